Imports System.Drawing
Imports System.Reflection

Namespace Forms

    ''' <summary>
    ''' Loads icons and images embedded in an assembly as manifest resources named
    ''' Namespace.FileName. Returns Nothing when the assembly holds no such resource.
    ''' </summary>
    Public Class Icons

        Public Shared Function LoadIcon(ByVal Assembly As Assembly, ByVal Name As String, ByVal [Namespace] As String) As Icon
            Using Stream As IO.Stream = Assembly.GetManifestResourceStream(String.Concat([Namespace], ".", Name))
                If Stream Is Nothing Then Return Nothing
                Return New Icon(Stream)
            End Using
        End Function

        Public Shared Function LoadImage(ByVal Assembly As Assembly, ByVal Name As String, ByVal [Namespace] As String) As Image
            Using Stream As IO.Stream = Assembly.GetManifestResourceStream(String.Concat([Namespace], ".", Name))
                If Stream Is Nothing Then Return Nothing
                ' Image.FromStream needs its stream for the image's lifetime, so a copy is returned.
                Using Loaded As Image = Image.FromStream(Stream)
                    Return New Bitmap(Loaded)
                End Using
            End Using
        End Function

    End Class

End Namespace
