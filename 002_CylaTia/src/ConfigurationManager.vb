' Keeps Organization objects in a dictionary keyed by lowercased name, and caches each
' organization's directory listing. Callers get an Organization from OrganizationsCollection, then
' call GetDirectory, which reloads only when the account's VCFROOT _index.mod write time passes
' the stamp saved at the last load. Each collection and each organization locks on its own object.
Imports System.IO
Imports System.Collections.Generic


''' <summary>
''' Class to centralise configuration management for maildir and various other areas of CylaTia
''' </summary>
Public Class ConfigurationManager


    Public Class OrganizationsCollection
        Inherits Dictionary(Of String, Organization)
        ''' <summary>
        ''' The shared GetByPostoffice locks the instance passed in, so it and GetOrganization
        ''' serialize on the same object.
        ''' </summary>
        Private mut As New Object

        Public Shared Function GetByPostoffice(ByVal Organizations As OrganizationsCollection, ByVal PostofficeName As String, Optional ByVal bCreate As Boolean = True, Optional ByVal TemplateObject As ConfigurationManager.Organization = Nothing) As Organization
            Dim org As ConfigurationManager.Organization = Nothing

            SyncLock Organizations.mut
                ' If the key is missing and bCreate is False, org stays Nothing. A TemplateObject
                ' is stored as the same instance, not a copy.
                If Not Organizations.TryGetValue(PostofficeName.ToLower, org) Then
                    If bCreate Then
                        If TemplateObject Is Nothing Then
                            org = New Organization(PostofficeName)
                        Else
                            org = TemplateObject
                        End If
                        ' If Add fails, the error is ignored and org is still returned.
                        Try
                            Organizations.Add(PostofficeName.ToLowerInvariant, org)
                        Catch ex As Exception

                        End Try
                    Else
                        org = Nothing
                    End If

                    
                End If
            End SyncLock

            Return org

        End Function

        ''' <summary>
        ''' Called to get the organization for an account
        ''' </summary>
        Public Function GetOrganization(ByVal AccountName As String) As Organization
            Dim org As ConfigurationManager.Organization = Nothing

            SyncLock mut
                Try
                    ' A missing account gets a new Organization that is never added to the
                    ' collection, so each call builds a fresh one with an empty cache.
                    If Not Me.TryGetValue(AccountName.ToLowerInvariant, org) Then
                        org = New Organization(AccountName)
                    End If

                Catch ex As Exception

                End Try
            End SyncLock

            Return org
        End Function

    End Class

    Public Class Organization
        Public AccountName As String
        Private DirectoryData As System.Data.DataView = Nothing
        Private DirectoryMutex As New Object
        Private DirectoryLastLoadTime As DateTime = DateTime.MinValue

        Public Sub New(ByVal AccountName As String)
            Me.AccountName = AccountName
        End Sub

        Public Function GetDirectoryChangeTimeStamp() As DateTime
            'if the VCFROOT _index.mod file changed then the directory has changed
            Try
                Dim FileName = CylaTia.Administration.modConfig.GetMailRoot() & "\" & AccountName & "\VCFROOT\_index.mod"
                ' A missing index file returns the current time, so GetDirectory reloads on every
                ' call. An error returns MinValue, which alone never triggers a reload.
                If Not File.Exists(FileName) Then Return DateTime.UtcNow
                Return File.GetLastWriteTimeUtc(FileName)
            Catch ex As Exception
            End Try
            Return DateTime.MinValue
        End Function
        ''' <summary>
        ''' Called to get the directory
        ''' </summary>
        Public Function GetDirectory() As System.Data.DataView
            SyncLock DirectoryMutex
                Dim lastChangeTime As DateTime = Me.GetDirectoryChangeTimeStamp

                ' Example: after a load stamped 09:00, a rewrite stamped 09:05 passes this test
                ' and reloads. 09:05 then becomes the new baseline.
                If DirectoryData Is Nothing Or lastChangeTime > Me.DirectoryLastLoadTime Then
                    Using d As New CylaTia.Administration.Directory
                        DirectoryData = d.GetFilteredListDataView(Me.AccountName, "")
                        DirectoryLastLoadTime = lastChangeTime
                    End Using
                End If
            End SyncLock
            Return DirectoryData

        End Function
    End Class

End Class
