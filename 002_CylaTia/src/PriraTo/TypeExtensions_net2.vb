Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Global.PriraTo
    ''' <summary>
    ''' Plug-in discovery: the types in the assemblies of a folder that derive from, or implement,
    ''' a base type.
    ''' </summary>
    Public Module TypeExtensions_net2

        ''' <summary>
        ''' Every type other than BaseType itself that BaseType is assignable from, in the .dll and
        ''' .exe files of Directory (and of its subfolders with bIncludeSubdirectories). Files that
        ''' are not .NET assemblies are skipped.
        ''' </summary>
        <Extension()> _
        Public Function FindImplementingTypes(ByVal BaseType As Type, ByVal Directory As DirectoryInfo, ByVal bIncludeSubdirectories As Boolean) As List(Of Type)
            Dim Found As New List(Of Type)
            If Directory Is Nothing OrElse Not Directory.Exists Then Return Found
            Dim Scope As SearchOption = If(bIncludeSubdirectories, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
            For Each File As FileInfo In Directory.GetFiles("*.*", Scope)
                Dim Extension As String = File.Extension.ToLowerInvariant()
                If Extension <> ".dll" AndAlso Extension <> ".exe" Then Continue For
                Dim Types() As Type
                Try
                    Types = Assembly.LoadFrom(File.FullName).GetTypes()
                Catch ex As ReflectionTypeLoadException
                    Types = ex.Types
                Catch ex As Exception
                    Continue For
                End Try
                For Each T As Type In Types
                    If T IsNot Nothing AndAlso T IsNot BaseType AndAlso BaseType.IsAssignableFrom(T) AndAlso Not Found.Contains(T) Then Found.Add(T)
                Next
            Next
            Return Found
        End Function

    End Module
End Namespace
