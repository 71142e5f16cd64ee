Option Explicit On
Option Strict On

Namespace Charting

    ''' <summary>
    ''' This class will create an HTML table construct
    ''' </summary>
    ''' <remarks></remarks>
    Public Class HTMLGraph
        ''' <summary>
        ''' Holds the data values to be charted
        ''' </summary>
        ''' <remarks></remarks>
        Public DataValues() As String

        ''' <summary>
        ''' Holds the DataLabels
        ''' </summary>
        ''' <remarks></remarks>
        Public DataLabel() As String
        ''' <summary>
        ''' Holds the colors to be used in the data values
        ''' </summary>
        ''' <remarks></remarks>
        Public DataValueColors() As String

        ''' <summary>
        ''' Holds the colors for the gradient fade
        ''' </summary>
        ''' <remarks></remarks>
        Public DataValueFadeToColors() As String

        ''' <summary>
        ''' Holds the scale of the y axis
        ''' </summary>
        ''' <remarks></remarks>
        Public YScale As Double = 1
        ''' <summary>
        ''' Holds width in pixels of the graph
        ''' </summary>
        ''' <remarks></remarks>
        Public Width As Integer = 0
        ''' <summary>
        ''' Holds the data label color
        ''' </summary>
        ''' <remarks></remarks>
        Public DataLabelColor As String = "black"
        ''' <summary>
        ''' Holds the Graph Title
        ''' </summary>
        ''' <remarks></remarks>
        Public GraphTitle As String = ""

        ''' <summary>
        ''' Holds the size of the drawing canvas (typically 100%) or number of pixels
        ''' </summary>
        ''' <remarks></remarks>
        Public CanvasWidth As String = "100%"

        ''' <summary>
        ''' Holds the horizonatal alignment
        ''' </summary>
        ''' <remarks></remarks>
        Public HorizonatalAlignment As String = "center"

        ''' <summary>
        ''' Holds the alignment for the title
        ''' </summary>
        ''' <remarks></remarks>
        Public TitleAlignment As String = "center"

        ''' <summary>
        ''' Holds the style for the data label
        ''' </summary>
        ''' <remarks></remarks>
        Public DataLabelStyle As String = "font-family:Arial;font-size:10pt; vertical-align:top; background-color:white;padding-left:2px;padding-right:2px;padding-bottom:1px;padding-top:2px;border-top:1px lightgray dotted"

        ''' <summary>
        ''' Holds the style for the Graph Title
        ''' </summary>
        ''' <remarks></remarks>
        Public GraphTitleStyle As String = "font-family:Arial;font-size:14pt;color:black;margin-bottom:15px"

        ''' <summary>
        ''' Holds the style for the Graph Chart
        ''' </summary>
        ''' <remarks></remarks>
        Public GraphChartStyle As String = "padding-left:2px;padding-right:2px;padding-top:1px;background-color:white;border:solid 1px lightgray;"

        ''' <summary>
        ''' Holds the style for the graph container
        ''' </summary>
        ''' <remarks></remarks>
        Public GraphStyle As String = "font-family:Arial;font-size:14pt;color:black;padding-bottom:4px;padding-top:10px;"

        ''' <summary>
        ''' Holds the style for the graph columns
        ''' </summary>
        ''' <remarks></remarks>
        Public GraphColumnStyle As String = "font-family:Arial;font-size:10pt"


        ''' <summary>
        ''' Holds the column color
        ''' </summary>
        ''' <remarks></remarks>
        Public Color As String = "blue"
        ''' <summary>
        ''' Holds the colors that the bar will fade to color
        ''' </summary>
        ''' <remarks></remarks>
        Public GradientColor As String = "#494949"
        ''' <summary>
        ''' Holds the maximum chart height.  Set to zero for unrestricted scaling
        ''' </summary>
        ''' <remarks></remarks>
        Public MaxChartHeight As Long = 300
        ''' <summary>
        ''' Holds the minimum chart height 
        ''' </summary>
        ''' <remarks></remarks>
        Public MinChartHeight As Long = 300

        ''' <summary>
        ''' Holds the maximum column width 
        ''' </summary>
        ''' <remarks></remarks>
        Public MaxColumnWidth As Long = 100


        ''' <summary>
        ''' Sample data lets a new instance render without setup. Callers replace it through the
        ''' Set...FromString methods.
        ''' </summary>
        Public Sub New()
            SetDataFromString("7000:1000:300:50")
            SetLabelsFromString("Label 1:Label 2:Label 3:Label 4")
            SetDataColorsFromString("green:red:blue:lightblue")
            GraphTitle = "My Graph Title"
            Width = 500
        End Sub

        ''' <summary>
        ''' Allows the labels under the graph columns to be set 
        ''' </summary>
        ''' <param name="sLabels">colon delimited strings eg "label1:label2:label3:label4"</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetLabelsFromString(ByVal sLabels As String) As Long
            ' Colon is the only delimiter, so a label cannot contain ':'. Entry i labels column i.
            DataLabel = Split(sLabels, ":")
        End Function

        ''' <summary>
        ''' Allows you to set the values of the columns via a string
        ''' </summary>
        ''' <param name="sValues"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetDataFromString(ByVal sValues As String) As Long
            ' Every entry must convert with CLng when the graph is rendered.
            DataValues = Split(sValues, ":")
        End Function

        ''' <summary>
        ''' Allows you to set the data colors
        ''' </summary>
        ''' <param name="sColors"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetDataColorsFromString(ByVal sColors As String) As Long
            ' Per-column colors are used only when the list has two or more entries (see
            ' GetGraphHTML).
            DataValueColors = Split(sColors, ":")
        End Function
        ''' <summary>
        ''' Allows you to set the values which the bar will fade to
        ''' </summary>
        ''' <param name="sColors"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetDataFadeToColorsFromString(ByVal sColors As String) As Long
            DataValueFadeToColors = Split(sColors, ":")
        End Function

        ''' <summary>
        ''' Allows you to save the HTML representation of this graph 
        ''' </summary>
        ''' <param name="FileName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SaveAsHTML(ByVal FileName As String) As Boolean
            ' The HTML is built outside the Try, so rendering errors still throw and only file
            ' errors return False. An existing file is overwritten.
            Dim sHTML As String
            sHTML = GetGraphHTML()
            Try
                Dim objFile As New System.IO.StreamWriter(FileName)
                objFile.Write(sHTML)
                objFile.Close()
                Return (True)
            Catch ex As Exception
                Return (False)
            End Try
        End Function

        ''' <summary>
        ''' Gets a random color code
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetRandomColor() As String
            ' Next(0, 255) excludes 255, so each component is 0 to 254. Each is formatted as two
            ' hex digits, e.g. 171 gives "AB", building "#RRGGBB".
            Dim oRandom As New Random
            Dim sHex As String
            Dim iNum As Integer

            GetRandomColor = "#"
            sHex = oRandom.Next(0, 255).ToString("X2")
            GetRandomColor &= sHex
            iNum = oRandom.Next(0, 255)
            sHex = iNum.ToString("X2")
            GetRandomColor &= sHex
            iNum = oRandom.Next(0, 255)
            sHex = iNum.ToString("X2")
            GetRandomColor &= sHex
        End Function

        ''' <summary>
        ''' Gets the graph in the form of HTML
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetGraphHTML(Optional ByVal bWriteStyles As Boolean = True) As String
            Dim dAutoScale As Double
            Dim dColumnWidth As Double
            Dim i As Long
            Dim lVal As Long
            Dim lUbound As Long
            Dim lGraphHeight As Long
            ' The label count sets the column count. DataValues needs at least as many entries, or
            ' indexing throws.
            lUbound = UBound(DataLabel)

            ' The largest value drives the scaling. When no value is positive it stays 0.
            dAutoScale = 0

            '-----------------------------------------------
            'Work out what the highest figure is
            '-----------------------------------------------
            For i = 0 To lUbound
                lVal = CLng(DataValues(CInt(i)))
                If lVal > dAutoScale Then
                    dAutoScale = lVal
                End If
            Next
            ' YScale is changed on the instance, so a later call starts from the adjusted scale.
            ' Scaling is skipped when no value is positive.
            If dAutoScale > 0 Then
                ' Stretches small data to fill the minimum height. A max of 50 with YScale 1 and
                ' MinChartHeight 300 gives YScale 6, so the tallest bar is 300.
                If MinChartHeight > 0 And (MinChartHeight > (dAutoScale * YScale)) Then
                    YScale = MinChartHeight / dAutoScale
                End If

                ' Compares the unscaled maximum and runs after the minimum rule, so it wins. A max
                ' of 7000 with MaxChartHeight 300 gives YScale of about 0.043, so the tallest bar
                ' is 300.
                If MaxChartHeight > 0 AndAlso (dAutoScale > MaxChartHeight) Then
                    YScale = MaxChartHeight / dAutoScale
                End If

            End If


            GetGraphHTML = ""
            '------------------------------------
            'Write the style classes
            '------------------------------------
            If bWriteStyles Then
                ' With bWriteStyles False the markup still uses the classes DataLabel, GraphTitle,
                ' Graph, GraphColumn and GraphChart, so the page must define them.
                GetGraphHTML &= "<style>"
                GetGraphHTML &= ".DataLabel {" & DataLabelStyle & "}"
                GetGraphHTML &= ".GraphTitle {" & GraphTitleStyle & " }"
                GetGraphHTML &= ".Graph {" & GraphStyle & "}"
                GetGraphHTML &= ".GraphColumn {" & GraphColumnStyle & "}"
                GetGraphHTML &= ".GraphChart {" & GraphChartStyle & "}"
                GetGraphHTML &= "</style>"
            End If

            '------------------------------------
            'Graph container
            '-------------------------------------
            GetGraphHTML &= "<table class=""Graph"" cellpadding=0 cellspacing=0 width=" & CanvasWidth & ">"
            GetGraphHTML &= "<tr>"
            GetGraphHTML &= "<td align=""" & HorizonatalAlignment & """>"

            '-------------------------------------------------
            'If there is a title then add it 
            '-------------------------------------------------
            If GraphTitle <> "" Then
                GetGraphHTML &= "<table class=""GraphTitle"" cellpadding=0 cellspacing=0 width=100%>"
                GetGraphHTML &= "<tr>"
                GetGraphHTML &= "<td align=""" & TitleAlignment & """>"
                GetGraphHTML &= GraphTitle
                GetGraphHTML &= "</td>"
                GetGraphHTML &= "</tr>"
                GetGraphHTML &= "</table>"
            End If

            '-------------------------------------------------
            'The holder for the chart
            '-------------------------------------------------
            GetGraphHTML &= "<table  class=""GraphChart""  cellpadding=0 cellspacing=0 width=" & Width & ">"
            ' Fixes the bar row at the maximum height. Zero leaves the row height to the content.
            If MaxChartHeight > 0 Then
                GetGraphHTML &= "<tr style=""height:" & MaxChartHeight & "px;"">"
            Else
                GetGraphHTML &= "<tr>"
            End If

            '-------------------------------------------------------------------------------------
            'Loop through each row, setting the width of the columns and the color of them
            '-------------------------------------------------------------------------------------
            dColumnWidth = 0
            If Width > 0 Then
                If lUbound >= 0 Then
                    ' This reduces to 100 / column count percent, e.g. 4 columns give 25. With
                    ' Width 0 every cell gets width 0%.
                    dColumnWidth = (Width / (lUbound + 1)) / Width * 100

                End If
            End If
            For i = 0 To lUbound
                lVal = CLng(DataValues(CInt(i)))

                ' CLng rounds the scaled value, e.g. 50 * 6 gives a height of 300.
                lGraphHeight = CLng(lVal * YScale)
                ' Zero and negative values get an empty cell, which keeps each column aligned with
                ' its label.
                If lVal > 0 Then
                    Dim sColor As String
                    Dim sGradientToColor As String
                    Dim sFilter As String

                    'Set the colors
                    sColor = Color
                    sGradientToColor = GradientColor
                    ' A single-entry color list is ignored in favour of Color. A missing entry for
                    ' column i gets a random color.
                    If DataValueColors IsNot Nothing AndAlso UBound(DataValueColors) > 0 Then
                        Try
                            sColor = DataValueColors(CInt(i))
                        Catch ex As Exception
                            'if we cant get a color just get a random one
                            sColor = GetRandomColor()
                        End Try
                    End If

                    ' The same rule applies to fade colors, falling back to GradientColor.
                    If DataValueFadeToColors IsNot Nothing AndAlso UBound(DataValueFadeToColors) > 0 Then
                        Try
                            sGradientToColor = DataValueFadeToColors(CInt(i))
                        Catch ex As Exception
                            'if we cant get the gradient color then use the one set here
                            sGradientToColor = GradientColor
                        End Try
                    End If

                    sFilter = ";"
                    ' The gradient uses the legacy Internet Explorer filter. Other browsers ignore
                    ' it and show the flat background color.
                    If sGradientToColor <> "" Then
                        sFilter = "filter:progid:DXImageTransform.Microsoft.Gradient(GradientType=0, StartColorStr='" & sColor & "', EndColorStr='" & sGradientToColor & "');"
                    End If

                    GetGraphHTML = GetGraphHTML & "<td class=""GraphColumn"" Valign=BOTTOM width=" & dColumnWidth & "% >" & _
                                   "<center><div style=""color:" & DataLabelColor & ";" & "padding-top:2px;" & sFilter & "height:" & lGraphHeight & ";background-color:" & sColor & ";top:0"">" & lVal & "</div></center>" & "</td>"

                Else
                    GetGraphHTML = GetGraphHTML & "<td  class=""GraphColumn"" Valign=BOTTOM width=" & dColumnWidth & "% >" & "&nbsp;" & "</td>"
                End If
            Next

            GetGraphHTML = GetGraphHTML & "</tr>"


            '-------------------------------------------------------------------------------------
            'Write the data labels under each column
            '-------------------------------------------------------------------------------------
            GetGraphHTML = GetGraphHTML & "<tr>"
            ' One label cell per column, in the same order as the bars.
            For i = 0 To lUbound
                GetGraphHTML = GetGraphHTML & "<td class=""DataLabel"" width=" & dColumnWidth & "% >" & "<center>" & DataLabel(CInt(i)) & "</center>" & "</td>"
            Next
            GetGraphHTML = GetGraphHTML & "</tr>"

            GetGraphHTML = GetGraphHTML & "</table>"

            GetGraphHTML = GetGraphHTML & "</td>"

            GetGraphHTML = GetGraphHTML & "</tr>"
            GetGraphHTML = GetGraphHTML & "</table>"

        End Function

    End Class

End Namespace
