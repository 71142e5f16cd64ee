' Maps client item IDs to CylaTia item IDs for one migration folder and keeps the map in an
' _index.xml file under the configured directory's
' Migrate\Postoffice\Mailbox\Migration\RelativeFolder path. LoadItems fills the in-memory cache
' from that file, ClientItemExists and AddItem query and extend the cache, and SaveItems writes
' the whole cache back. The cache is never cleared, so reusing an instance for another folder
' carries earlier entries over.
Imports System.Xml
Imports System.Security.Cryptography
Imports System.IO
Imports System.Web
Imports Microsoft.VisualBasic

Namespace Administration.Migration
Public Class SynchronisationMapper
    ''' <summary>
    ''' Set by AddItem. SaveItems does not reset it.
    ''' </summary>
    Public bHasChanges As Boolean = False

    ''' <summary>
    ''' Keys are client item IDs and values are CylaTia IDs. Dictionary.Add throws on a duplicate
    ''' key.
    ''' </summary>
    Private ItemCache As New Dictionary(Of String, String)

    Public Overloads Sub LoadItems(ByVal Postoffice As String, ByVal Mailbox As String, ByVal RelativeFolder As String)
        Try
            Dim FolderIndexPath As String = Path.Combine(GetSaveItemPath(Postoffice, Mailbox, RelativeFolder), "_index.xml")

            Dim SyncDoc As New XmlDocument()
            SyncDoc.Load(FolderIndexPath)

            ' Each child of the root needs a ClientItemID child and an ID attribute. A missing
            ' file, a missing node or a duplicate key raises an exception that is swallowed below,
            ' so the cache keeps only the entries added before the failure.
            For Each xmlItem As XmlNode In SyncDoc.DocumentElement
                ItemCache.Add(xmlItem.SelectSingleNode("ClientItemID").InnerText, xmlItem.Attributes.GetNamedItem("ID").InnerText)
            Next

            Return
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Check ClientItemExists first, because a duplicate ClientItemId makes Add throw here and
    ''' nothing in this method catches it.
    ''' </summary>
    Public Function AddItem(ByVal ClientItemId As String, ByVal CylaTiaId As String) As Boolean
        ItemCache.Add(ClientItemId, CylaTiaId)

        bHasChanges = True
    End Function

    Public Function ClientItemExists(ByVal ClientItemId As String) As Boolean
        Dim sCacheValue As String = ""
        Try
            ' A Nothing key makes TryGetValue throw, and that case reports False.
            Return ItemCache.TryGetValue(ClientItemId, sCacheValue)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Overloads Function GetSaveItemPath(ByVal Postoffice As String, ByVal Mailbox As String, ByVal RelativeFolder As String) As String
        Try
            ' The base directory comes from the registry, and the whole folder chain is created.
            ' Any failure returns an empty string.
            Dim sBaseDir As String = RegistryAccess.GetRegistryString("SOFTWARE\cylatia\cylatia", "Configuration Directory", "", "")
            Dim sResultPath As String = Path.Combine(sBaseDir, "Migrate")
            sResultPath = Path.Combine(sResultPath, Postoffice)
            sResultPath = Path.Combine(sResultPath, Mailbox)
            sResultPath = Path.Combine(sResultPath, "Migration")
            sResultPath = Path.Combine(sResultPath, RelativeFolder)
            IO.Directory.CreateDirectory(sResultPath)

            Return sResultPath
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Overloads Sub SaveItems(ByVal Postoffice As String, ByVal Mailbox As String, ByVal RelativeFolder As String)
        Try
            Dim FolderIndexPath As String = Path.Combine(GetSaveItemPath(Postoffice, Mailbox, RelativeFolder), "_index.xml")

            Dim xmlItemList, xmlItemInstance As String

            ' The document is built by string concatenation. The client ID sits in CDATA so
            ' LoadItems reads it back unchanged through InnerText, while the ID value goes into
            ' the attribute as it is. UID and LastModifiedDate are written as fixed values.
            xmlItemList = "<?xml version=""1.0""?><FolderItems>"

            For Each ItemA As KeyValuePair(Of String, String) In ItemCache
                xmlItemInstance = "<Item ID=""" + ItemA.Value + """>"

                xmlItemInstance += "<UID></UID>"
                xmlItemInstance += "<LastModifiedDate>0</LastModifiedDate>"

                xmlItemInstance += "<ClientItemID><![CDATA[" + ItemA.Key + "]]></ClientItemID>"

                xmlItemInstance += "</Item>"
                xmlItemList += xmlItemInstance
            Next

            xmlItemList = xmlItemList + "</FolderItems>"

            Try
                ' A failed write is swallowed, so the caller gets no sign that the index was not
                ' saved.
                File.WriteAllText(FolderIndexPath, xmlItemList)
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
