' Parses a command string into the shared Arguments array and NumArguments count, then lets
' callers read entries back one at a time. GetArguments must run first: it splits on single spaces
' and rejoins double-quoted runs into one argument with the quotes removed. GetThisArg reads those
' entries and can join several again when one opens a quote it does not close, moving the caller's
' index past what it consumed. CommandLine, CommandLineArgs and CommandLineIsEmpty expose the
' process command line.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.CompilerServices

Public Module modCommandLine
	Public Arguments() As String
	Public NumArguments As Integer
	
	Public Function CommandLine() As String
		Return System.Environment.CommandLine
	End Function
	
	Public Function CommandLineArgs() As String()
		
		Return System.Environment.GetCommandLineArgs()
		
	End Function
	
	Public Function CommandLineIsEmpty() As Boolean
		
		If System.Environment.CommandLine = "" Then
			Return True
		Else
			Return False
		End If
		
	End Function
	
	Public Sub GetArguments(ByVal CommandArguments As String)
		
		Dim sBuildString As String = ""
		' Splitting on one space means consecutive spaces yield empty tokens, each stored as an
		' empty argument.
		Dim strCommandArguments() As String = Split(CommandArguments, " ")
		Dim iCount As Integer
		Dim bBuildinString As Boolean
		Dim iNumString As Integer
		
		iNumString = UBound(strCommandArguments)
		bBuildinString = False
		' Only the count is reset; ReDim Preserve below resizes Arguments to the new count, so
		' entries from an earlier call are overwritten or dropped.
		NumArguments = 0
		
		For iCount = 0 To iNumString
			If Not bBuildinString Then
				'   No string
				If Left(strCommandArguments(iCount), 1) = Chr(34) Then
					If Right(strCommandArguments(iCount), 1) = Chr(34) Then
						bBuildinString = False
						NumArguments = NumArguments + 1
						' Example: a "b c" d gives tokens a, "b, c" and d, and ends with Arguments
						' = a, b c, d and NumArguments = 3.
						ReDim Preserve Arguments(NumArguments - 1)
						Arguments(NumArguments - 1) = Replace(strCommandArguments(iCount), Chr(34), "")
					Else
						' An unmatched opening quote starts a run; if the input ends before a
						' closing quote, that run is never stored.
						bBuildinString = True
						sBuildString = Replace(strCommandArguments(iCount), Chr(34), "")
					End If
				Else
					NumArguments = NumArguments + 1
					ReDim Preserve Arguments(NumArguments - 1)
					Arguments(NumArguments - 1) = strCommandArguments(iCount)
				End If
			Else
				If Right(strCommandArguments(iCount), 1) = Chr(34) Then
					If Left(strCommandArguments(iCount), 1) = Chr(34) Then
						'   Only argument on the line
						sBuildString = sBuildString & Replace(strCommandArguments(iCount), Chr(34), "")
					Else
						'   End of string
						sBuildString = sBuildString & " " & Replace(strCommandArguments(iCount), Chr(34), "")
					End If
					NumArguments = NumArguments + 1
					ReDim Preserve Arguments(NumArguments - 1)
					Arguments(NumArguments - 1) = sBuildString
					sBuildString = ""
					bBuildinString = False
				Else
					sBuildString = sBuildString & " " & strCommandArguments(iCount)
				End If
			End If
		Next 
		
	End Sub
	
	Public Function GetThisArg(ByRef intArgNumber As Integer) As String
		
		' With errors resumed, an empty argument makes Asc fail, iAscii stays 0 and the empty text
		' is returned.
		On Error Resume Next
		
		Dim bStringFound As Boolean
		Dim sText As String
		Dim iAscii As Integer
		
		sText = ""
		
		'   If there are no arguments, then return a null string
		If NumArguments = 0 Then
			GetThisArg = sText
			Exit Function
		End If
		
		'   If the argument requested equals the number of arguments
		'   then return a null string
		If intArgNumber = NumArguments Then
			GetThisArg = sText
			Exit Function
		End If
		
		bStringFound = False
		'   Read first character of argument
		iAscii = Asc(Left(Arguments(intArgNumber), 1))
		sText = Arguments(intArgNumber)
		'   See if it is a string
		Dim switchVar As Integer = iAscii
		Select Case switchVar
			' A double quote or char codes 145 to 148 count as an opening quote, and the closing
			' character must be the same one.
			Case Asc(""""), 145, 146, 147, 148
				If InStr(2, Arguments(intArgNumber), Chr(iAscii), CompareMethod.Text) <= 0 Then
					If intArgNumber < NumArguments - 1 Then
						While Not bStringFound
							' intArgNumber is ByRef, so the caller's index ends on the last
							' argument joined; e.g. with entries Chr(34)&"a", "b"&Chr(34), "c", a
							' call with 0 returns both joined by a space with quotes kept and sets
							' the index to 1.
							intArgNumber = intArgNumber + 1
							sText = sText & " " & Arguments(intArgNumber)
							If InStr(1, Arguments(intArgNumber), Chr(iAscii), CompareMethod.Text) > 0 Then
								bStringFound = True
							End If
						End While
					End If
				End If
		End Select
		
		GetThisArg = sText
		
	End Function
End Module
