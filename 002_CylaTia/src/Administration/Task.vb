' Stores and edits filter action tasks, identified by action id and task id and scoped by
' postoffice and mailbox, through one of two back ends chosen by ProviderPlatform.GetValue(). When
' that value is non-zero, a FilterTask provider object is driven by numbered column rules; when it
' is zero, native MEAIMF.DLL functions exchange a fixed-layout structure. The public fields are
' both the search criteria and the result buffer: callers fill them, call GetTask, FindFirstTask
' or FindNextTask, then read them back. A typical listing sets Host and calls SetHost, fills the
' criteria, calls FindFirstTask, then loops on FindNextTask while restoring the criteria before
' each call, and ends with FindClose. The shared helpers build tasks from form values, list them,
' and reorder them by deleting all tasks of an action and adding them back in list order.
Option Strict Off
Option Explicit On
Imports System.Web.UI.WebControls
Imports System.Data
Imports CylaTia.Configuration.Providers
Namespace Administration
<CLSCompliant(true)>
Public Class Task
Inherits CylaTia.Administration.Providers.ProviderAdapterBase

    ''' <summary>
    ''' Each native entry point takes the task structure ByRef, so the DLL reads the criteria from
    ''' that memory and writes the found or stored record back into it; the callers then copy
    ''' selected fields back into the instance.
    ''' </summary>
    Private Declare Function TaskGet Lib "MEAIMF.DLL" (ByRef lpTask As ITASKENTRYTYPE) As Integer
	Private Declare Function TaskFindFirst Lib "MEAIMF.DLL" (ByRef lpTask As ITASKENTRYTYPE) As Integer
	Private Declare Function TaskFindNext Lib "MEAIMF.DLL" (ByRef lpTask As ITASKENTRYTYPE) As Integer
	Private Declare Function TaskAdd Lib "MEAIMF.DLL" (ByRef lpTask As ITASKENTRYTYPE) As Integer
    ''' <summary>
    ''' TaskEdit receives the record to locate and its replacement as two separate structures,
    ''' filled by EditTask from the current fields and from its arguments.
    ''' </summary>
    Private Declare Function TaskEdit Lib "MEAIMF.DLL" (ByRef TargetTask As ITASKENTRYTYPE, ByRef NewTask As ITASKENTRYTYPE) As Integer
    Private Declare Function TaskRemove Lib "MEAIMF.DLL" (ByRef lpTask As ITASKENTRYTYPE) As Integer
	''' <summary>
	''' Selects the host for the native calls that follow; SetHost calls it only when the native
	''' back end is in use.
	''' </summary>
	Private Declare Function SetCurrentHost Lib "MEAIMF.DLL" (ByVal CurrentHost As String) As Integer

	''' <summary>
	''' An empty string in any of these text fields means that field is not used for matching by
	''' GetMatchingRules.
	''' </summary>
	Public TaskType as string

	Public ActionID As String
	Public TaskID As String
	Public Values As String
		''' <summary>
		''' Status -1 means any status: GetMatchingRules and the provider path of EditTask skip it,
		''' and InitFind and the listing loops reset it to -1.
		''' </summary>
		Public Status As Integer
    Public Description As String
    Public Host As String

    Public Postoffice As String
    Public Mailbox As String

    Public IndexResult as long = -1

    ''' <summary>
    ''' Creates the provider object on first use from the ActionID, Postoffice, Mailbox and Host
    ''' values current at that moment; it is not rebuilt on later calls, so those fields should be
    ''' set before the first provider-path call on an instance.
    ''' </summary>
    Public Overrides Sub ProviderInit()
        If ProviderObject Is Nothing Then
            ProviderObject = New FilterTask(Me.ActionID, Me.Postoffice, Me.Mailbox, Me.Host)
        End If
    End Sub

    ''' <summary>
    ''' Field order and the SizeConst values fix the in-memory layout passed to MEAIMF.DLL: seven
    ''' strings of 128 characters, one of 1024 for Description, and one Integer. Reordering or
    ''' resizing a field changes what the native side reads.
    ''' </summary>
    Public Structure ITASKENTRYTYPE
		<VBFixedString(128),System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public ActionID As String
		<VBFixedString(128),System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public TaskID As String
		<VBFixedString(128),System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public Values As String
		''' <summary>
		''' Status is the only non-string member and sits between Values and TaskType in the layout.
		''' </summary>
		Public Status As Integer
		<VBFixedString(128),System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public TaskType As String
		<VBFixedString(1024),System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)> Public Description As String
		<VBFixedString(128),System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public Postoffice As String
		<VBFixedString(128),System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)> Public Mailbox As String
    End Structure

    ''' <summary>
    ''' Builds the provider search rules from the non-blank fields only, so each set field narrows
    ''' the match and each blank field matches anything.
    ''' </summary>
    Private Function GetMatchingRules() As CylaTia.Configuration.AdapterBase.ColumnMatchingRules

        Dim oRules As CylaTia.Configuration.AdapterBase.ColumnMatchingRules
        oRules = New CylaTia.Configuration.AdapterBase.ColumnMatchingRules()

        ' Column numbers are shared with GetColumnValues, GetProperties and EditTask: 0 Status, 1
        ' TaskID, 2 Values, 3 TaskType, 4 Description, 5 ActionID, 6 Postoffice, 7 Mailbox. A
        ' change to one mapping has to be made in all of them.
        If Not String.IsNullOrEmpty(Me.Postoffice) Then
            oRules.AddRule(6, Me.Postoffice, False, True, False)
        End If

        If Not String.IsNullOrEmpty(Me.Mailbox) Then
            oRules.AddRule(7, Me.Mailbox, False, True, False)
        End If

        If Not String.IsNullOrEmpty(Me.ActionID) Then
            oRules.AddRule(5, Me.ActionID, False, True, False)
        End If

        If Not String.IsNullOrEmpty(Me.TaskID) Then
            oRules.AddRule(1, Me.TaskID, False, True, False)
        End If

        If (Me.Status <> -1) Then
            ' The status rule is added with the four-argument AddRule overload, unlike the string
            ' rules, which pass a fifth False.
            oRules.AddRule(0, Me.Status, False, True)
        End If

        If Not String.IsNullOrEmpty(Me.TaskType) Then
            oRules.AddRule(3, Me.TaskType, False, True, False)
        End If

        If Not String.IsNullOrEmpty(Me.Description) Then
            oRules.AddRule(4, Me.Description, False, True, False)
        End If

        If Not String.IsNullOrEmpty(Me.Values) Then
            oRules.AddRule(2, Me.Values, False, True, False)
        End If

        ' An empty rule set comes back as Nothing, so an all-blank search, such as one made
        ' straight after InitFind, passes Nothing to the provider.
        If (oRules.Count = 0) Then oRules = Nothing

        Return oRules

    End Function

    ''' <summary>
    ''' Unlike GetMatchingRules, every one of the eight columns is written, blanks included, so an
    ''' added record gets an explicit value in each column; any exception while building the set
    ''' yields Nothing.
    ''' </summary>
    Private Function GetColumnValues() As CylaTia.Configuration.AdapterBase.ColumnValues

        Dim oValues As CylaTia.Configuration.AdapterBase.ColumnValues

        Try
            oValues = New CylaTia.Configuration.AdapterBase.ColumnValues()

            oValues.AddValue(6, Me.Postoffice, False, True)
            oValues.AddValue(7, Me.Mailbox, False, True)

            oValues.AddValue(5, Me.ActionID, False, True)
            oValues.AddValue(1, Me.TaskID, False, True)
            oValues.AddValue(0, Me.Status, False, True)
            oValues.AddValue(3, Me.TaskType, False, True)
            oValues.AddValue(4, Me.Description, False, True)
            oValues.AddValue(2, Me.Values, False, True)

        Catch ex As Exception
            oValues = Nothing
        End Try

        Return oValues

    End Function

    ''' <summary>
    ''' Copies the provider's current record into the fields in the order shown. Status text that is
    ''' empty or not numeric makes CType throw, and the method then returns False with Postoffice,
    ''' Mailbox, ActionID and TaskID already updated while TaskType, Description and Values keep
    ''' their previous values.
    ''' </summary>
    Private Function GetProperties() As Boolean

        Dim bResult As Boolean = True

        Try

            Me.Postoffice = ProviderObject.GetPropertyAsString(6, "")
            Me.Mailbox = ProviderObject.GetPropertyAsString(7, "")

            ActionID = ProviderObject.GetPropertyAsString(5, "")
            TaskID = ProviderObject.GetPropertyAsString(1, "")
            Status = CType(ProviderObject.GetPropertyAsString(0, ""), Integer)
            TaskType = ProviderObject.GetPropertyAsString(3, "")
            Description = ProviderObject.GetPropertyAsString(4, "")
            Values = ProviderObject.GetPropertyAsString(2, "")

        Catch ex As Exception
            bResult = False
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Returns 1 without any native call when the provider back end is active; otherwise it returns
    ''' the result of SetCurrentHost for the Host field.
    ''' </summary>
    Public Function SetHost() As Integer

        If CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> 0 Then Return 1
        Return SetCurrentHost(Me.Host)

    End Function

    ''' <summary>
    ''' Returns the task types offered for a filter as code and label pairs, in display order.
    ''' SetTaskProperties also uses this list to look up the Description it stores for a type code.
    ''' </summary>
    Public Shared Function GetTaskTypes(Optional ByRef Params As Dictionary(Of String, String) = Nothing) As List(Of KeyValuePair(Of String, String))

        Dim TaskTypes As List(Of KeyValuePair(Of String, String))
        TaskTypes = New List(Of KeyValuePair(Of String, String))

        TaskTypes.Add(New KeyValuePair(Of String, String)("QUARANTINE", "Move message to Quarantine folder"))

        Dim sMailbox As String = ""
        ' Params may be Nothing or lack a "Mailbox" key; both leave sMailbox empty.
        If Not Params Is Nothing Then
            If Params.TryGetValue("Mailbox", sMailbox) = False Then
                sMailbox = ""
            End If
        End If
        ' The folder-based MOVE, COPY and JUNK types are offered only when a non-empty mailbox is
        ' supplied, so for a postoffice-level call they are absent from the list.
        If Not String.IsNullOrEmpty(sMailbox) Then
            TaskTypes.Add(New KeyValuePair(Of String, String)("MOVE", "Move message to folder..."))
            TaskTypes.Add(New KeyValuePair(Of String, String)("COPY", "Copy message to folder..."))
            TaskTypes.Add(New KeyValuePair(Of String, String)("JUNK", "Move message to Junk E-Mail folder"))
        End If

        TaskTypes.Add(New KeyValuePair(Of String, String)("COPY_TO_BADMAIL", "Copy to BadMail"))
        TaskTypes.Add(New KeyValuePair(Of String, String)("COPY_TO_QUARANTINE", "Copy to Quarantine"))

        TaskTypes.Add(New KeyValuePair(Of String, String)("DELETE", "Delete Message"))

        TaskTypes.Add(New KeyValuePair(Of String, String)("NOTIFY_SENDER", "Notify Sender"))
        TaskTypes.Add(New KeyValuePair(Of String, String)("NOTIFY_RECIPIENTS", "Notify Recipient"))
        TaskTypes.Add(New KeyValuePair(Of String, String)("NOTIFY_ADDRESS", "Notify Address"))
        TaskTypes.Add(New KeyValuePair(Of String, String)("FORWARD_TO_ADDRESS", "Forward to Address"))
        TaskTypes.Add(New KeyValuePair(Of String, String)("EXECUTE_APPLICATION", "Execute Application"))
        TaskTypes.Add(New KeyValuePair(Of String, String)("ADD_HEADER", "Add Message Header"))
        TaskTypes.Add(New KeyValuePair(Of String, String)("ADD_SUBJECT_PREFIX", "Add Subject Prefix"))
        TaskTypes.Add(New KeyValuePair(Of String, String)("EXTRA_ACTION_MARKASSPAM", "Mark as spam"))
        TaskTypes.Add(New KeyValuePair(Of String, String)("STOP_PROCESSING", "Stop Processing Filters"))

        Return TaskTypes

    End Function

    ''' <summary>
    ''' MemberwiseClone gives a shallow copy: the string and integer fields are copied as values,
    ''' and any reference-typed state is shared with the original.
    ''' </summary>
    Public Function Clone() As Task
        Return CType(MemberwiseClone(), Task)
    End Function

    ''' <summary>
    ''' Loads a single record matching the current fields into the instance and returns 1 when one
    ''' is found. On the provider path the result is 0 or 1; on the native path it is whatever
    ''' TaskGet returns.
    ''' </summary>
    Public Function GetTask() As Integer

        If CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> 0 Then

            ProviderInit()
            ' GetFirst receives Nothing when no field is set, because GetMatchingRules returns
            ' Nothing for an empty rule set.
            If ProviderObject.GetFirst(GetMatchingRules) = True Then

                GetProperties()
                GetTask = 1

            Else
                GetTask = 0
            End If

            ' The query connection is closed straight away because GetTask reads only one record,
            ' whether or not a match was found.
            ProviderObject.QueryConnectionClose()

        Else

            ' Text fields are converted with CString before the native call and back with
            ' NonCString after it; Postoffice and Mailbox are also trimmed first.
            Dim lpTask As ITASKENTRYTYPE
            lpTask.ActionID = CString(ActionID)
            lpTask.TaskID = CString(TaskID)
            lpTask.Values = CString(Values)
            lpTask.Status = Status
            lpTask.TaskType = CString(TaskType)
            lpTask.Description = CString(Description)
            lpTask.Postoffice = CString(Trim(Postoffice))
            lpTask.Mailbox = CString(Trim(Mailbox))

            GetTask = TaskGet(lpTask)

            ' Only TaskID, Values, Status, TaskType and Description are copied back, so ActionID,
            ' Postoffice and Mailbox keep the values given as criteria.
            TaskID = NonCString(lpTask.TaskID)
            Values = NonCString(lpTask.Values)
            Status = lpTask.Status
            TaskType = NonCString(lpTask.TaskType)
            Description = NonCString(lpTask.Description)

        End If

    End Function

    ''' <summary>
    ''' Starts a search with the current fields as criteria and loads the first match. Unlike
    ''' GetTask, the provider query stays open so that FindNextTask can continue it.
    ''' </summary>
    Public Function FindFirstTask() As Integer

        If CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> 0 Then

            ProviderInit()
            If ProviderObject.FindFirst(GetMatchingRules) = True Then
                GetProperties()
                FindFirstTask = 1
            Else
                FindFirstTask = 0
            End If

        Else

            Dim lpTask As ITASKENTRYTYPE
            lpTask.ActionID = CString(ActionID)
            lpTask.TaskID = CString(TaskID)
            lpTask.Values = CString(Values)
            lpTask.Status = Status
            lpTask.TaskType = CString(TaskType)
            lpTask.Description = CString(Description)
            lpTask.Postoffice = CString(Trim(Postoffice))
            lpTask.Mailbox = CString(Trim(Mailbox))

            FindFirstTask = TaskFindFirst(lpTask)
            TaskID = NonCString(lpTask.TaskID)
            Values = NonCString(lpTask.Values)
            Status = lpTask.Status
            TaskType = NonCString(lpTask.TaskType)
            Description = NonCString(lpTask.Description)

        End If

    End Function

    ''' <summary>
    ''' On the provider path FindNext continues the open query and ignores the fields. On the native
    ''' path the current fields are sent again, so callers reset them to the original criteria
    ''' before each call, as LoadActions and LoadTaskArray do.
    ''' </summary>
    Public Function FindNextTask() As Integer

        If CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> 0 Then
            ProviderInit()
            If (ProviderObject.FindNext()) Then
                GetProperties()
                FindNextTask = 1
            Else
                FindNextTask = 0
            End If
        Else
            Dim lpTask As ITASKENTRYTYPE
            lpTask.ActionID = CString(ActionID)
            lpTask.TaskID = CString(TaskID)
            lpTask.Values = CString(Values)
            lpTask.Status = Status
            lpTask.TaskType = CString(TaskType)
            lpTask.Description = CString(Description)
            lpTask.Postoffice = CString(Trim(Postoffice))
            lpTask.Mailbox = CString(Trim(Mailbox))
            FindNextTask = TaskFindNext(lpTask)

            TaskID = NonCString(lpTask.TaskID)
            Values = NonCString(lpTask.Values)
            Status = lpTask.Status
            TaskType = NonCString(lpTask.TaskType)
            Description = NonCString(lpTask.Description)

        End If
    End Function

    ''' <summary>
    ''' Stores the current fields as a new record. It returns 0 without touching either back end
    ''' when TaskID or ActionID is empty.
    ''' </summary>
    Public Function AddTask() As Integer

        If (Not String.IsNullOrEmpty(Me.TaskID) And Not String.IsNullOrEmpty(Me.ActionID)) Then

            If CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> 0 Then

                ProviderInit()
                ' The provider receives every column from GetColumnValues, blanks included.
                If ProviderObject.Add(GetColumnValues, True) = True Then
                    AddTask = 1
                Else
                    AddTask = 0
                End If

            Else

                Dim lpTask As ITASKENTRYTYPE
                lpTask.ActionID = CString(ActionID)
                lpTask.TaskID = CString(TaskID)
                lpTask.Values = CString(Values)
                lpTask.Status = Status
                lpTask.TaskType = CString(TaskType)
                lpTask.Description = CString(Description)
                lpTask.Postoffice = CString(Trim(Postoffice))
                lpTask.Mailbox = CString(Trim(Mailbox))

                ' The structure is read back after TaskAdd, so any values the DLL writes into it
                ' end up in the fields.
                AddTask = TaskAdd(lpTask)
                TaskID = NonCString(lpTask.TaskID)
                Values = NonCString(lpTask.Values)
                Status = lpTask.Status
                TaskType = NonCString(lpTask.TaskType)
                Description = NonCString(lpTask.Description)

            End If

        Else
            AddTask = 0
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Deletes using the non-blank fields as the key, the same rules a search would use. With only
    ''' ActionID, Postoffice and Mailbox set, the key covers every task of that action, which is how
    ''' SaveActionArray clears an action before adding its tasks back.
    ''' </summary>
    Public Function RemoveTask() As Integer

        If CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> 0 Then

            ProviderInit()
            If (ProviderObject.Delete(GetMatchingRules, False, True) = True) Then
                RemoveTask = 1
            Else
                RemoveTask = 0
            End If

        Else

            ' The native path sends the full record, blanks included.
            Dim lpTask As ITASKENTRYTYPE
            lpTask.Postoffice = CString(Trim(Postoffice))
            lpTask.Mailbox = CString(Trim(Mailbox))
            lpTask.ActionID = CString(ActionID)
            lpTask.TaskID = CString(TaskID)
            lpTask.Values = CString(Values)
            lpTask.Status = Status
            lpTask.TaskType = CString(TaskType)
            lpTask.Description = CString(Description)
            RemoveTask = TaskRemove(lpTask)
        End If

    End Function

    ''' <summary>
    ''' Replaces the record described by the current fields with the new values and returns 1 on
    ''' success. The fields must still describe the stored record, as they do after GetTask, because
    ''' they are used to locate it.
    ''' </summary>
    Public Function EditTask(ByVal NewTaskID As String, ByVal NewStatus As Integer, ByVal NewTaskLocatorID As String, ByVal NewTaskType As String, ByVal NewDescription As String, ByVal NewValues As String) As Integer

        If CylaTia.Administration.Providers.ProviderAdapterBase.ProviderPlatform.GetValue() <> 0 Then

            ProviderInit()
            Dim oValues As CylaTia.Configuration.AdapterBase.ColumnValues
            oValues = New CylaTia.Configuration.AdapterBase.ColumnValues()

            ' Only non-empty arguments, and a status other than -1, become column values, so a
            ' blank argument leaves that column unchanged on the provider path. NewTaskLocatorID
            ' is written to column 5, the column ActionID uses elsewhere.
            If Not String.IsNullOrEmpty(NewTaskID) Then oValues.AddValue(1, NewTaskID, False, True)
            If (NewStatus <> -1) Then oValues.AddValue(0, NewStatus, False, True)
            If Not String.IsNullOrEmpty(NewDescription) Then oValues.AddValue(4, NewDescription, False, True)
            If Not String.IsNullOrEmpty(NewValues) Then oValues.AddValue(2, NewValues, False, True)
            If Not String.IsNullOrEmpty(NewTaskLocatorID) Then oValues.AddValue(5, NewTaskLocatorID, False, True)
            If Not String.IsNullOrEmpty(NewTaskType) Then oValues.AddValue(3, NewTaskType, False, True)

            ' GetMatchingRules is built from the current, not the new, field values, so it locates
            ' the existing record.
            If ProviderObject.Edit(GetMatchingRules, oValues, True) = True Then
                EditTask = 1
            Else
                EditTask = 0
            End If

        Else

            Dim lpTaskOld As ITASKENTRYTYPE
            lpTaskOld = New ITASKENTRYTYPE()

            Dim lpTaskNew As ITASKENTRYTYPE
            lpTaskNew = New ITASKENTRYTYPE()

            ' The native edit runs only when a new task id and the current ActionID are both
            ' non-empty; otherwise it returns 0.
            If (Not String.IsNullOrEmpty(NewTaskID) And Not String.IsNullOrEmpty(ActionID)) Then

                ' The target structure holds the current state of the record.
                lpTaskOld.ActionID = ActionID
                lpTaskOld.TaskID = TaskID
                lpTaskOld.Values = Values
                lpTaskOld.Status = Status
                lpTaskOld.TaskType = TaskType
                lpTaskOld.Description = Description
                lpTaskOld.Postoffice = Postoffice
                lpTaskOld.Mailbox = Mailbox

                ' The replacement keeps the current ActionID and takes every other value from the
                ' arguments.
                lpTaskNew.ActionID = ActionID
                lpTaskNew.TaskID = NewTaskID
                lpTaskNew.Values = NewValues
                lpTaskNew.Status = NewStatus
                lpTaskNew.TaskType = NewTaskType
                lpTaskNew.Description = NewDescription

                EditTask = TaskEdit(lpTaskOld, lpTaskNew)
            Else
                EditTask = 0
            End If
        End If

        ' After a successful edit the fields take the new values, so the instance again describes
        ' the stored record and can be edited again.
        If (EditTask = 1) Then
            ActionID = ActionID
            TaskID = NewTaskID
            Values = NewValues
            Status = NewStatus
            TaskType = NewTaskType
            Description = NewDescription
        End If

    End Function

    ''' <summary>
    ''' Resets a Task to the any-value state: empty strings, which are left out of matching, and
    ''' Status -1.
    ''' </summary>
    Public Shared Sub InitFind(ByVal oMFT As Task)
        With oMFT
            .Host = ""
            .TaskID = ""
            .ActionID = ""
            .TaskType = ""
            .Description = ""
            .Status = -1
            .Values = ""
            .Postoffice = ""
            .Mailbox = ""
        End With
    End Sub
    ''' <summary>
    ''' Returns every task of an action, optionally scoped by postoffice, mailbox and host, as a
    ''' DataTable of string columns, one row per task in the order the back end returns them. When
    ''' nothing matches, the table has its columns and no rows.
    ''' </summary>
    Public Shared Function LoadActions(ByVal ActionId As String, Optional ByVal msPostoffice As String = "", Optional ByVal msMailbox As String = "", Optional ByVal msHost As String = "") As DataTable
        Dim mTable As DataTable
        Dim mColumn As DataColumn
        Dim mRow As DataRow

        mTable = New DataTable("datatable")

        mColumn = New DataColumn("ActionId", Type.GetType("System.String"))
        mTable.Columns.Add(mColumn)

        mColumn = New DataColumn("TaskId", Type.GetType("System.String"))
        mTable.Columns.Add(mColumn)

        mColumn = New DataColumn("Status", Type.GetType("System.String"))
        mTable.Columns.Add(mColumn)

        mColumn = New DataColumn("Values", Type.GetType("System.String"))
        mTable.Columns.Add(mColumn)


        mColumn = New DataColumn("Description", Type.GetType("System.String"))
        mTable.Columns.Add(mColumn)

        mColumn = New DataColumn("TaskType", Type.GetType("System.String"))
        mTable.Columns.Add(mColumn)

        mColumn = New DataColumn("Postoffice", Type.GetType("System.String"))
        mTable.Columns.Add(mColumn)

        mColumn = New DataColumn("Mailbox", Type.GetType("System.String"))
        mTable.Columns.Add(mColumn)

        ' The Using block disposes the search object once the listing and FindClose are done.
        Using v_objTask As New Task

            With v_objTask
                .Host = msHost
                .SetHost()

                .TaskID = ""
                .ActionID = ActionId
                .TaskType = ""
                .Description = ""
                .Status = -1
                .Values = ""
                .Postoffice = msPostoffice
                .Mailbox = msMailbox
            End With

            ' A Do...Loop While runs the body for the record FindFirstTask already loaded before
            ' asking FindNextTask for the next one.
            If v_objTask.FindFirstTask() = 1 Then
                Do


                    mRow = mTable.NewRow

                    mRow("ActionId") = v_objTask.ActionID
                    mRow("TaskID") = v_objTask.TaskID
                    ' Status is stored as text because the column type is String, for example 1
                    ' becomes "1".
                    mRow("Status") = v_objTask.Status
                    mRow("Description") = v_objTask.Description
                    mRow("TaskType") = v_objTask.TaskType
                    mRow("Values") = v_objTask.Values
                    mRow("Postoffice") = v_objTask.Postoffice
                    mRow("Mailbox") = v_objTask.Mailbox

                    mTable.Rows.Add(mRow)

                    ' The criteria are restored because the previous match overwrote them and the
                    ' native FindNextTask reads them again.
                    v_objTask.TaskID = ""
                    v_objTask.ActionID = ActionId
                    v_objTask.TaskType = ""
                    v_objTask.Description = ""
                    v_objTask.Status = -1
                    v_objTask.Values = ""
                    v_objTask.Postoffice = msPostoffice
                    v_objTask.Mailbox = msMailbox

                Loop While v_objTask.FindNextTask() = 1

            End If

            ' FindClose runs whether or not any task was found.
            v_objTask.FindClose()
        End Using

        LoadActions = mTable
    End Function

    ''' <summary>
    ''' Fills a Task's TaskType, Status, Values, Postoffice and Description from posted form values,
    ''' with the type in "filterTaskType". It returns 1 unless the Case "" branch sets 0.
    ''' Caller-supplied postoffice and mailbox take precedence over the form's "Postoffice" and
    ''' "Mailbox" entries.
    ''' </summary>
    Private Shared Function SetTaskProperties(ByRef oTask As Task, ByRef NamedItems As System.Collections.Specialized.NameValueCollection, Optional ByVal sPostoffice As String = "", Optional ByVal sMailbox As String = "", Optional ByVal sHost As String = "") As Integer
        
        Dim sTaskType as String = NamedItems.Item("filterTaskType")

        Dim sTaskParameter As String = ""

        ' These fallbacks read the form only when the caller passed an empty value.
        If String.IsNullOrEmpty(sPostoffice) Then sPostoffice = NamedItems.Item("Postoffice")
        If String.IsNullOrEmpty(sMailbox) Then sMailbox = NamedItems.Item("Mailbox")

        Dim result as integer = 1

        If (Not String.IsNullOrEmpty(sTaskType)) Then

            oTask.TaskType = sTaskType

            Dim sEnabled as string = NamedItems.Item("enabled")
            
            If Not String.IsNullOrEmpty(sEnabled) Then
            	' "on" and "checked" are compared without regard to case, and "1" exactly, so "ON"
            	' gives Status 1 while "yes" or "true" gives 0; a missing value also gives 0.
            	oTask.Status = CInt(IIf(sEnabled.ToLower = "on" or sEnabled = "1" or sEnabled.ToLower = "checked", 1, 0))    
            Else
            	oTask.Status = 0
            End If

            ' Chooses the parameter stored in Values for each type; types that need none, and type
            ' codes not listed, leave it empty.
            Select Case sTaskType.ToUpper

                Case "COPY", "MOVE"
                    sTaskParameter = NamedItems.Item("filterTaskFolder")

                Case "JUNK"
                    sTaskParameter = ""

                Case "QUARANTINE"
                    sTaskParameter = ""

                Case "COPY_TO_BADMAIL"
                    sTaskParameter = ""
                    
                Case "DELETE"
                    sTaskParameter = ""

                Case "COPY_TO_QUARANTINE"
                    sTaskParameter = ""

                Case "NOTIFY_SENDER", "NOTIFY_RECIPIENTS", "NOTIFY_ADDRESS", "FORWARD_TO_ADDRESS"
                    sTaskParameter = NamedItems.Item("filterTaskAddress")
                    ' Addresses get an "[SMTP:" prefix and "]" suffix unless the text already
                    ' starts with "[SMTP:", for example "x" becomes "[SMTP:x]" while "[SMTP:x]" is
                    ' kept as it is.
                    If (Not sTaskParameter.StartsWith("[SMTP:")) Then
                        sTaskParameter = "[SMTP:" + sTaskParameter + "]"
                    End If

                Case "EXECUTE_APPLICATION"
                    ' The two form values are joined with a pipe, for example "run" and "-q" give
                    ' "run|-q"; a missing parameters entry leaves a trailing pipe, as in "run|".
                    sTaskParameter = NamedItems.Item("filterTaskExecuteCommand") & "|" & NamedItems.Item("filterTaskExecuteParameters")

                Case "ADD_HEADER"
                    sTaskParameter = NamedItems.Item("filterTaskHeaderName") & "|" & NamedItems.Item("filterTaskHeaderValue")

                Case "ADD_SUBJECT_PREFIX"
                    sTaskParameter = NamedItems.Item("filterTaskSubjectPrefix")

                Case "STOP_PROCESSING"
                    sTaskParameter = ""

                Case ""
                    result = 0

            End Select

        End If

        ' Values is assigned in every case, so an empty or missing task type clears it.
        oTask.Values = sTaskParameter

        Dim Params As New Dictionary(Of String,String)
        Params.Add("Postoffice", sPostoffice)
        Params.Add("Mailbox", sMailbox)

        oTask.Postoffice = sPostoffice

        ' The mailbox is passed so that MOVE, COPY and JUNK are in the list only when a mailbox is
        ' known; the Description is then taken from the entry whose code equals sTaskType.
        Dim oKeyValue As KeyValuePair(Of String, String) = GetTaskTypes(Params).Find(Function(p) p.Key = sTaskType)

        If Not IsNothing(oKeyValue) Then
            oTask.Description = oKeyValue.Value
        End If

        Return result

    End Function

    ''' <summary>
    ''' Creates a task from posted form values under the given action and host with a fresh task id,
    ''' and returns AddTask's result. When SetTaskProperties returns 0, nothing is added and 0 is
    ''' returned.
    ''' </summary>
    Public Shared Function AddFilterAction(ByRef NamedItems As System.Collections.Specialized.NameValueCollection, Optional ByVal sActionId As String = "", Optional ByVal sPostoffice As String = "", Optional ByVal sMailbox As String = "", Optional ByVal sHost As String = "") As Integer
        Dim iRetVal As Integer = 0

        Using objFilterAction As New Task()

            ' Only NamedItems is passed, so the postoffice and mailbox come from the form's
            ' "Postoffice" and "Mailbox" entries.
            If SetTaskProperties(objFilterAction, NamedItems) = 0 Then
                Exit Function
            End If

            With objFilterAction
                .Host = sHost
                .SetHost()

                .ActionID = sActionId
                ' A new GUID from modConfig.GetGUID always gives a non-empty TaskID, which AddTask
                ' requires together with ActionID.
                .TaskID = modConfig.GetGUID()

                iRetVal = objFilterAction.AddTask()
            End With
        End Using
        Return iRetVal


    End Function

    ''' <summary>
    ''' Rebuilds a task from posted form values and writes it over the stored task found by action
    ''' id, task id, postoffice, mailbox and host. The result is EditTask's return value, or 0 when
    ''' the form is rejected or no stored task matches.
    ''' </summary>
    Public Shared Function EditFilterAction(ByRef NamedItems As System.Collections.Specialized.NameValueCollection, Optional ByVal sActionId As String = "", Optional ByVal sTaskId As String = "", Optional ByVal sPostoffice As String = "", Optional ByVal sMailbox As String = "", Optional ByVal sHost As String = "") As Integer
        Dim iRetVal As Integer = 0
        Dim sLocatorId As String = ""

        Using newFilterTask As New Task
            If SetTaskProperties(newFilterTask, NamedItems) = 0 Then
                Exit Function
            End If

            Using v_oldfilterTask As New Task()
                ' InitFind clears every criterion first, so only the values set next take part in
                ' the lookup.
                InitFind(v_oldfilterTask)
                v_oldfilterTask.Postoffice = sPostoffice
                v_oldfilterTask.Mailbox = sMailbox
                v_oldfilterTask.ActionID = sActionId
                v_oldfilterTask.TaskID = sTaskId
                v_oldfilterTask.Host = sHost

                If v_oldfilterTask.GetTask = 1 Then
                    ' The stored ids are kept, so the edit replaces the existing record and does
                    ' not create a new identity.
                    newFilterTask.TaskID = v_oldfilterTask.TaskID
                    newFilterTask.ActionID = v_oldfilterTask.ActionID

                    ' A stored task with no id gets a new GUID, because the native edit requires a
                    ' non-empty new task id.
                    If String.IsNullOrEmpty(newFilterTask.TaskID) Then newFilterTask.TaskID = modConfig.GetGUID()
                    ' sLocatorId is empty, so EditTask adds no column 5 value and the action id
                    ' stays unchanged on the provider path.
                    iRetVal = v_oldfilterTask.EditTask(newFilterTask.TaskID, newFilterTask.Status, sLocatorId, newFilterTask.TaskType, newFilterTask.Description, newFilterTask.Values)

                End If
            End Using
        End Using
        Return iRetVal


    End Function

    ''' <summary>
    ''' Refills TaskArray with one new Task for each task of the action, in back-end order, copying
    ''' ids, type, values, status and description but not postoffice or mailbox. SaveActionArray and
    ''' SetTaskPosition work on this list.
    ''' </summary>
    Public Shared Sub LoadTaskArray(ByRef TaskArray As List(Of Task), ByVal msFilterID As String, Optional ByVal msPostoffice As String = "", Optional ByVal msMailbox As String = "", Optional ByVal msHost As String = "")

        TaskArray.Clear()

        Using v_objTask As New Task()

            With v_objTask
                .Host = msHost
                .SetHost()

                .TaskID = ""
                .ActionID = msFilterID
                .TaskType = ""
                .Description = ""
                .Status = -1
                .Values = ""
                .Postoffice = msPostoffice
                .Mailbox = msMailbox
            End With

            If v_objTask.FindFirstTask() = 1 Then

                Do
                    Using v_objCurrentTask As New Task()

                        With v_objCurrentTask
                            .ActionID = v_objTask.ActionID
                            .TaskID = v_objTask.TaskID
                            .Description = v_objTask.Description
                            .Values = v_objTask.Values
                            .TaskType = v_objTask.TaskType
                            .Status = v_objTask.Status

                            ' The three notification types get a fixed label that replaces the
                            ' stored Description, matching the labels in GetTaskTypes.
                            Select Case (v_objTask.TaskType)
                                Case "NOTIFY_SENDER"
                                    v_objCurrentTask.Description = "Notify Sender"
                                Case "NOTIFY_RECIPIENTS"
                                    v_objCurrentTask.Description = "Notify Recipient"
                                Case "NOTIFY_ADDRESS"
                                    v_objCurrentTask.Description = "Notify Address"
                            End Select
                        End With
                        TaskArray.Add(v_objCurrentTask)

                        ' The criteria are restored before the next FindNextTask, for the same
                        ' reason as in LoadActions.
                        v_objTask.TaskID = ""
                        v_objTask.ActionID = msFilterID
                        v_objTask.TaskType = ""
                        v_objTask.Description = ""
                        v_objTask.Status = -1
                        v_objTask.Values = ""
                        v_objTask.Postoffice = msPostoffice
                        v_objTask.Mailbox = msMailbox

                    End Using
                Loop While v_objTask.FindNextTask() = 1

            End If

            v_objTask.FindClose()

        End Using

    End Sub

    ''' <summary>
    ''' Moves one task within the list and writes the whole list back through SaveActionArray.
    ''' Nothing happens when NewIndex is negative or equals CurrentIndex, and any exception ends the
    ''' call without a save.
    ''' </summary>
    Public Shared Sub MoveTask(ByRef TaskArray As List(Of Task), ByVal msFilterID As String, ByVal CurrentIndex As Integer, ByVal NewIndex As Integer, Optional ByVal msPostoffice As String = "", Optional ByVal msMailbox As String = "", Optional ByVal msHost As String = "")
        If ((NewIndex >= 0) And (NewIndex <> CurrentIndex)) Then
            Try
                ' Removing before inserting means NewIndex counts positions in the shortened list,
                ' for example A,B,C,D with 0 moved to 2 gives B,C,A,D.
                Dim oTask As Task = TaskArray.Item(CurrentIndex)
                TaskArray.RemoveAt(CurrentIndex)
                TaskArray.Insert(NewIndex, oTask)
                SaveActionArray(TaskArray, msFilterID, msPostoffice, msMailbox, msHost)

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Makes the stored tasks of an action match the list exactly, including its order. It deletes
    ''' the action's tasks and adds each list entry back, since adding is the only way the order is
    ''' set here.
    ''' </summary>
    Public Shared Sub SaveActionArray(ByRef TaskArray As List(Of Task), ByVal msFilterID As String, Optional ByVal msPostoffice As String = "", Optional ByVal msMailbox As String = "", Optional ByVal msHost As String = "")

        Using v_objTask As New Task()

            With v_objTask
                .Host = msHost
                .SetHost()
                .ActionID = msFilterID
                .Status = -1
                .TaskID = ""
                .TaskType = ""
                .Values = ""
                .Description = ""
                .Postoffice = msPostoffice
                .Mailbox = msMailbox
            End With

            ' With TaskID, TaskType, Values and Description empty and Status -1, the delete key is
            ' only ActionID, Postoffice and Mailbox.
            v_objTask.RemoveTask()

            Dim rule As Task
            ' Each task is added in list position order under the given postoffice and mailbox,
            ' with its own ActionID and TaskID. AddTask skips any entry whose TaskID or ActionID
            ' is empty.
            For Each rule In TaskArray
                With v_objTask
                    .Host = msHost
                    .SetHost()
                    .ActionID = rule.ActionID
                    .Status = rule.Status
                    .TaskID = rule.TaskID
                    .TaskType = rule.TaskType
                    .Values = rule.Values
                    .Description = rule.Description
                    .Postoffice = msPostoffice
                    .Mailbox = msMailbox
                    .AddTask()
                End With
            Next

        End Using
    End Sub

    ''' <summary>
    ''' Moves a task to a new position in its action's task order and returns 1 once the task id is
    ''' found and the move is handed to MoveTask, or 0 otherwise. NewPosition is either an absolute
    ''' index or, with bIsRelativePosition, an offset from the current index.
    ''' </summary>
    Public Shared Function SetTaskPosition(ByVal sActionID As String, ByVal sTaskID As String, ByVal NewPosition As Integer, Optional bIsRelativePosition As Boolean = False, Optional ByVal sPostoffice As String = "", Optional ByVal sMailbox As String = "", Optional ByVal sHost As String = "") As Integer
        Dim iResult As Integer = 0

        Dim iCount As Integer = 0
        Dim iCurrent As Integer = -1

        Dim taskList As List(Of Task) = New List(Of Task)

        LoadTaskArray(taskList, sActionID, sPostoffice, sMailbox)

        iCount = 0
        iCurrent = -1

        ' The loop does not stop at a match, so if task ids repeat, the last matching index is
        ' used.
        For Each oListTask As Task In taskList
            If (oListTask.TaskID = sTaskID) Then
               iCurrent = iCount
            End If

            iCount = iCount + 1
        Next


        If iCurrent >= 0 Then


            ' A relative move adds the offset to the current index, for example a task at index 2
            ' with NewPosition -1 moves to index 1.
            If bIsRelativePosition = True Then
                NewPosition = iCurrent + NewPosition
            Else
                ' An absolute position is accepted only from 1 to Count-1; anything else returns 0
                ' with no change.
                If ((NewPosition <= 0) Or (NewPosition >= taskList.Count)) Then
                    Exit Function
                End If
            End If

            ' MoveTask is not given the host, so the save uses its default empty host.
            MoveTask(taskList, sActionID, iCurrent, NewPosition, sPostoffice, sMailbox)
            iResult = 1
        End If

        Return iResult

    End Function

End Class
End Namespace
