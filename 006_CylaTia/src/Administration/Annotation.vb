Imports System.IO

Namespace Administration
''' <summary>
''' Postoffice annotation files (such as the FOOTER.TXT and FOOTER.HTM message footers), kept in
''' &lt;config&gt;\Postoffices\&lt;postoffice&gt;\annotations. An annotation is enabled while its file
''' carries its own name; a disabled one is kept under the same name prefixed with "_", which is
''' the name the settings pages read and write while it is disabled.
''' </summary>
Public Class Annotation

    Private Shared Function GetAnnotationFolder(ByVal Postoffice As String) As String
        Return modConfig.GetMailConfigDirectory() & "\Postoffices\" & Postoffice & "\annotations"
    End Function

    Private Shared Function GetAnnotationPath(ByVal Postoffice As String, ByVal AnnotationName As String) As String
        Return GetAnnotationFolder(Postoffice) & "\" & AnnotationName
    End Function

    Public Shared Function AnnotationIsEnabled(ByVal Postoffice As String, ByVal AnnotationName As String) As Boolean
        Return File.Exists(GetAnnotationPath(Postoffice, AnnotationName))
    End Function

    Public Shared Sub EnableAnnotation(ByVal Postoffice As String, ByVal AnnotationName As String)
        MoveAnnotation(GetAnnotationPath(Postoffice, "_" & AnnotationName), GetAnnotationPath(Postoffice, AnnotationName))
    End Sub

    Public Shared Sub DisableAnnotation(ByVal Postoffice As String, ByVal AnnotationName As String)
        MoveAnnotation(GetAnnotationPath(Postoffice, AnnotationName), GetAnnotationPath(Postoffice, "_" & AnnotationName))
    End Sub

    Private Shared Sub MoveAnnotation(ByVal sSource As String, ByVal sTarget As String)
        If File.Exists(sSource) Then
            If File.Exists(sTarget) Then File.Delete(sTarget)
            File.Move(sSource, sTarget)
        End If
    End Sub

    ''' <summary>
    ''' Returns the annotation text, or "" when the file does not exist.
    ''' </summary>
    Public Shared Function GetAnnotation(ByVal Postoffice As String, ByVal AnnotationName As String) As String
        Dim sPath As String = GetAnnotationPath(Postoffice, AnnotationName)
        If Not File.Exists(sPath) Then Return ""
        Return File.ReadAllText(sPath)
    End Function

    ''' <summary>
    ''' Writes the annotation text, creating the annotations folder if needed. Returns "" on
    ''' success, else the error message.
    ''' </summary>
    Public Shared Function SaveAnnotation(ByVal Postoffice As String, ByVal AnnotationName As String, ByVal Text As String) As String
        Try
            IO.Directory.CreateDirectory(GetAnnotationFolder(Postoffice))
            File.WriteAllText(GetAnnotationPath(Postoffice, AnnotationName), Text)
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Class
End Namespace
