' Describes, for each kind of configuration table, the columns an adapter works with.
' GetTableSchema maps a Tables value to a newly built TableSchema. Its Columns array holds one
' AdapterBase.AdapterColumnData per column, and its Constraint array lists some of those columns
' by their enum values. The nested *Columns enums supply the identifiers that tie each
' AdapterColumnData entry and each Constraint entry to a column; the other enums give named values
' for scopes, statuses and types. Nothing is cached between calls, so every call returns new
' arrays, and a caller may alter what it gets without affecting later callers.
Imports System
Namespace Configuration
    ''' <summary>
    ''' Holds only shared members and nested types and keeps no state of its own, so GetTableSchema
    ''' can be called without creating an instance.
    ''' </summary>
    <CLSCompliant(True)> Public Class Schemas
        ''' <summary>
        ''' Builds the schema with a single Select Case on the table kind. Each AdapterColumnData
        ''' gets, in this order: an identifier from the matching *Columns enum, the column name as
        ''' text, its data type, a size, a negative number, and a default value held as a string.
        ''' The negative number is -1 for most columns and -2, -4 or -6 for some. The second array
        ''' becomes Constraint. For example, Tables.Options gives four columns and Constraint {0, 1,
        ''' 2}, the values of Scope, Query and OptionName.
        ''' </summary>
        Public Shared Function GetTableSchema(ByVal [Table] As Tables) As TableSchema
            Dim metadata As TableSchema

            ' Every listed Case overwrites this with a new TableSchema and Case Else throws, so
            ' the method never returns Nothing.
            metadata = Nothing

            ' Cases match by value, so their order here does not matter and need not follow the
            ' Tables enum. A Tables value missing from this Select fails at run time, not at
            ' compile time.
            Select Case [Table]
                Case Tables.Options
                    ' Array order (OptionName, OptionValue, Scope, Query) is not enum order
                    ' (Scope=0, Query=1, OptionName=2, OptionValue=3). Find an entry by the
                    ' identifier it carries, not by its index: Columns(0) describes OptionName,
                    ' whose value is 2. Constraint {Scope, Query, OptionName} leaves out only
                    ' OptionValue.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(OptionsColumns.OptionName, "OptionName", AdapterBase.ColumnDataType.String, 200, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(OptionsColumns.OptionValue, "OptionValue", AdapterBase.ColumnDataType.String, 200, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(OptionsColumns.Scope, "Scope", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(OptionsColumns.Query, "Query", AdapterBase.ColumnDataType.String, 255, - 1, "")}, New Integer() {OptionsColumns.Scope, OptionsColumns.Query, OptionsColumns.OptionName})

                Case Tables.AddressMap
                    ' Only SourceAddress (value 0) is in the Constraint. The first array entry is
                    ' Status, whose identifier is 4, so array position and enum value differ here
                    ' too. Scope is a String column of size 64 in this table, unlike the Integer
                    ' Scope columns of Options and Settings.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(AddressMapColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(AddressMapColumns.Scope, "Scope", AdapterBase.ColumnDataType.String, 64, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(AddressMapColumns.SourceAddress, "SourceAddress", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(AddressMapColumns.DestinationAddress, "DestinationAddress", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(AddressMapColumns.Account, "Account", AdapterBase.ColumnDataType.String, 128, - 1, "")}, New Integer() {AddressMapColumns.SourceAddress})

                Case Tables.Auth
                    ' Array order matches AuthColumns exactly (UserName=0 through Description=5),
                    ' so Columns(i) happens to describe the column with value i. That does not
                    ' hold for most other tables. Constraint is UserName alone.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(AuthColumns.UserName, "UserName", AdapterBase.ColumnDataType.String, 64, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(AuthColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(AuthColumns.Password, "Password", AdapterBase.ColumnDataType.String, 64, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(AuthColumns.Account, "Account", AdapterBase.ColumnDataType.String, 64, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(AuthColumns.Rights, "Rights", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(AuthColumns.Description, "Description", AdapterBase.ColumnDataType.String, 255, - 1, "")}, New Integer() {AuthColumns.UserName})

                Case Tables.Directory
                    ' Also in enum order. DirectoryEntryID is the only Constraint column,
                    ' EntryType is the only Integer column, and every String column has size 128.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(DirectoryColumns.DirectoryEntryID, "DirectoryEntryID", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(DirectoryColumns.EntryType, "EntryType", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(DirectoryColumns.DisplayName, "DisplayName", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(DirectoryColumns.Account, "Account", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(DirectoryColumns.DirectoryLocatorID, "DirectoryLocatorID", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(DirectoryColumns.MailAddress, "MailAddress", AdapterBase.ColumnDataType.String, 128, - 1, "")}, New Integer() {DirectoryColumns.DirectoryEntryID})

                Case Tables.Domain
                    ' Eleven entries, one per SMTPDomainColumns member, in enum order. The last
                    ' pairs SMTPDomainColumns.Alias with the name "AliasValue", so the stored name
                    ' differs from the enum member; matching by name must use "AliasValue".
                    ' UpStreamHost has size 512, the largest in this table. Constraint is
                    ' DomainName alone.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(SMTPDomainColumns.DomainName, "DomainName", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPDomainColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPDomainColumns.RedirectionStatus, "RedirectionStatus", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPDomainColumns.RedirectionHosts, "RedirectionHosts", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPDomainColumns.Account, "Account", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPDomainColumns.RetainMode, "RetainMode", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPDomainColumns.PollForMessages, "PollForMessages", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPDomainColumns.UpStreamHost, "UpStreamHost", AdapterBase.ColumnDataType.String, 512, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPDomainColumns.PollInterval, "PollInterval", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPDomainColumns.AliasMode, "AliasMode", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPDomainColumns.Alias, "AliasValue", AdapterBase.ColumnDataType.String, 255, - 1, "")}, New Integer() {SMTPDomainColumns.DomainName})

                Case Tables.Postoffice
                    ' Only Account, Status and Name get entries; PostofficesColumns.FolderType has
                    ' none. Array order (Account, Status, Name) is the reverse of enum order
                    ' (Name=0, Status=1, Account=2). Constraint is Name, value 0.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(PostofficesColumns.Account, "Account", AdapterBase.ColumnDataType.String, 64, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(PostofficesColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(PostofficesColumns.Name, "Name", AdapterBase.ColumnDataType.String, 128, - 1, "")}, New Integer() {PostofficesColumns.Name})

                Case Tables.Filters
                    ' Five String columns here, FilterEntryID, CriteriaID, ActionID, Description
                    ' and Note, have size 0. Outside this table, 0 appears only on Integer
                    ' columns. FilterEntryID's stored name is spelled "FilterEntryId". Account and
                    ' Mailbox carry -2 and Order carries -6 in the fifth argument, where the other
                    ' columns carry -1. Constraint is FilterEntryID.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(FilterColumns.FilterEntryID, "FilterEntryId", AdapterBase.ColumnDataType.String, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterColumns.CriteriaID, "CriteriaID", AdapterBase.ColumnDataType.String, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterColumns.ActionID, "ActionID", AdapterBase.ColumnDataType.String, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterColumns.Description, "Description", AdapterBase.ColumnDataType.String, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterColumns.Note, "Note", AdapterBase.ColumnDataType.String, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterColumns.DefaultOperator, "DefaultOperator", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterColumns.Account, "Account", AdapterBase.ColumnDataType.String, 255, - 2, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterColumns.Mailbox, "Mailbox", AdapterBase.ColumnDataType.String, 255, - 2, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterColumns.Order, "Order", AdapterBase.ColumnDataType.Integer, 0, - 6, "")}, New Integer() {FilterColumns.FilterEntryID})

                Case Tables.Mailbox
                    ' SizeLimit defaults to "-1" and RedirectStatus to "0". Both defaults are
                    ' written as strings although both columns are Integer. Postoffice carries -2
                    ' in the fifth argument. Constraint {Postoffice, Mailbox} is {5, 0}: the
                    ' postoffice comes first, not in enum order.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(MailboxColumns.Mailbox, "Mailbox", AdapterBase.ColumnDataType.String, 64, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(MailboxColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(MailboxColumns.SizeLimit, "SizeLimit", AdapterBase.ColumnDataType.Integer, 0, - 1, "-1"), _
                                                                                    New AdapterBase.AdapterColumnData(MailboxColumns.RedirectStatus, "RedirectStatus", AdapterBase.ColumnDataType.Integer, 0, - 1, "0"), _
                                                                                    New AdapterBase.AdapterColumnData(MailboxColumns.RedirectAddress, "RedirectAddress", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(MailboxColumns.Postoffice, "Postoffice", AdapterBase.ColumnDataType.String, 64, - 2, "")}, New Integer() {MailboxColumns.Postoffice, MailboxColumns.Mailbox})

                ' Three table kinds share one schema, so any change here alters AdminAccess,
                ' SMTPAccess and SMTPDeny together.
                Case Tables.AdminAccess, Tables.SMTPAccess, Tables.SMTPDeny
                    ' Constraint names every column except Status, in the order AccessRight,
                    ' Account, Mode, AddressMask, values {2, 3, 4, 0}. Mode carries -2 in the
                    ' fifth argument.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(ProtocolAccessColumns.AddressMask, "AddressMask", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ProtocolAccessColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ProtocolAccessColumns.AccessRight, "AccessRight", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ProtocolAccessColumns.Account, "Account", AdapterBase.ColumnDataType.String, 64, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ProtocolAccessColumns.Mode, "Mode", AdapterBase.ColumnDataType.Integer, 0, - 2, "")}, New Integer() {ProtocolAccessColumns.AccessRight, ProtocolAccessColumns.Account, ProtocolAccessColumns.Mode, ProtocolAccessColumns.AddressMask})

                Case Tables.POPDeny, Tables.POPAccess
                    ' Same columns, names, types and Constraint as the case above. Only two sizes
                    ' differ: AccessRight is 64 here and 255 there, and Account is 128 here and 64
                    ' there. Merging the two cases would change one set of sizes.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(ProtocolAccessColumns.AddressMask, "AddressMask", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ProtocolAccessColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ProtocolAccessColumns.AccessRight, "AccessRight", AdapterBase.ColumnDataType.String, 64, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ProtocolAccessColumns.Account, "Account", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ProtocolAccessColumns.Mode, "Mode", AdapterBase.ColumnDataType.Integer, 0, - 2, "")}, New Integer() {ProtocolAccessColumns.AccessRight, ProtocolAccessColumns.Account, ProtocolAccessColumns.Mode, ProtocolAccessColumns.AddressMask})

                Case Tables.Group
                    ' Array order matches GroupColumns, with Postoffice last (size 50, fifth
                    ' argument -2). Constraint {Postoffice, GroupName} is {4, 2}.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(GroupColumns.RecipientAddress, "RecipientAddress", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(GroupColumns.GroupFile, "GroupFile", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(GroupColumns.GroupName, "GroupName", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(GroupColumns.GroupStatus, "GroupStatus", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(GroupColumns.Postoffice, "Postoffice", AdapterBase.ColumnDataType.String, 50, - 2, "")}, New Integer() {GroupColumns.Postoffice, GroupColumns.GroupName})

                Case Tables.List
                    ' Thirty-nine entries, one per ListColumns member, in enum order. Several
                    ' stored names drop the enum's List prefix: ListStatus is "Status",
                    ' ListDescription is "Description", ListModeratorAddress is
                    ' "ModeratorAddress". ListName, ListType and ListAddress keep it. Only the
                    ' last entry, AccountName, has size 50 and -2 in the fifth argument.
                    ' Constraint {AccountName, ListName} is {38, 0}.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(ListColumns.ListName, "ListName", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.ListType, "ListType", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.ListStatus, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.ListDescription, "Description", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.ListHeaderAnnotationStatus, "HeaderAnnotationStatus", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.ListHeaderAnnotation, "HeaderAnnotation", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.ListFooterAnnotationStatus, "FooterAnnotationStatus", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.ListFooterAnnotation, "FooterAnnotation", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.ListModeratorAddress, "ModeratorAddress", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.ListAddress, "ListAddress", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.SubscribeMessageFileStatus, "SubscribeMessageFileStatus", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.SubscribeMessageFile, "SubscribeMessageFile", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.UnsubscribeMessageFileStatus, "UnsubscribeMessageFileStatus", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.UnsubscribeMessageFile, "UnsubscribeMessageFile", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.SubjectSuffixStatus, "SubjectSuffixStatus", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.SubjectSuffix, "SubjectSuffix", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.SubjectPrefixStatus, "SubjectPrefixStatus", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.SubjectPrefix, "SubjectPrefix", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.Owner, "Owner", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.HelpMessageFileStatus, "HelpMessageFileStatus", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.HelpMessageFile, "HelpMessageFile", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.RemovalMessageFileStatus, "RemovalMessageFileStatus", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.RemovalMessageFile, "RemovalMessageFile", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.ReplyToMode, "ReplyToMode", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.MaxMessageSize, "MaxMessageSize", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.PostingMode, "PostingMode", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.SubScriptionMode, "SubScriptionMode", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.AuthenticationMode, "AuthenticationMode", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.Password, "Password", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.DigestMode, "DigestMode", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.DigestMailbox, "DigestMailbox", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.DigestAnnotationMode, "DigestAnnotationMode", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.DigestAttachmentMode, "DigestAttachmentMode", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.DigestMessageSeparationMode, "DigestMessageSeparationMode", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.DigestSchedulingStatus, "DigestSchedulingStatus", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.DigestSchedulingMode, "DigestSchedulingMode", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.DigestSchedulingInterval, "DigestSchedulingInterval", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.FromAddressMode, "FromAddressMode", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListColumns.AccountName, "AccountName", AdapterBase.ColumnDataType.String, 50, - 2, "")}, New Integer() {ListColumns.AccountName, ListColumns.ListName})

                Case Tables.GroupMember
                    ' Every column is in the Constraint, ordered Mailbox, Postoffice, Address,
                    ' values {2, 1, 0}, the reverse of enum order. All three columns have size 50.
                    ' Postoffice and Mailbox carry -2 in the fifth argument and Address carries
                    ' -1.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(GroupMemberColumns.Address, "Address", AdapterBase.ColumnDataType.String, 50, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(GroupMemberColumns.Postoffice, "Postoffice", AdapterBase.ColumnDataType.String, 50, - 2, ""), _
                                                                                    New AdapterBase.AdapterColumnData(GroupMemberColumns.Mailbox, "Mailbox", AdapterBase.ColumnDataType.String, 50, - 2, "")}, New Integer() {GroupMemberColumns.Mailbox, GroupMemberColumns.Postoffice, GroupMemberColumns.Address})

                Case Tables.ListMember
                    ' Role and Status are listed in the opposite order to their enum values
                    ' (Status=1, Role=2). Both carry -4 in the fifth argument, a value no other
                    ' table uses. Constraint {Mailbox, Postoffice, Address} is {4, 3, 0} and
                    ' leaves out Role and Status.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(ListMemberColumns.Address, "Address", AdapterBase.ColumnDataType.String, 50, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListMemberColumns.Role, "Role", AdapterBase.ColumnDataType.Integer, 0, - 4, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListMemberColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 4, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListMemberColumns.Postoffice, "Postoffice", AdapterBase.ColumnDataType.String, 50, - 2, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ListMemberColumns.Mailbox, "Mailbox", AdapterBase.ColumnDataType.String, 50, - 2, "")}, New Integer() {ListMemberColumns.Mailbox, ListMemberColumns.Postoffice, ListMemberColumns.Address})

                Case Tables.SMTPBlacklist
                    ' Constraint covers every column except Status, ordered BannedDomainName,
                    ' Account, TargetDomainName, values {1, 3, 0}. The array lists Account (3)
                    ' before Status (2).
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(SMTPBlacklistColumns.TargetDomainName, "TargetDomainName", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPBlacklistColumns.BannedDomainName, "BannedDomainName", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPBlacklistColumns.Account, "Account", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SMTPBlacklistColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, "")}, New Integer() {SMTPBlacklistColumns.BannedDomainName, SMTPBlacklistColumns.Account, SMTPBlacklistColumns.TargetDomainName})

                Case Tables.POPRetrieval
                    ' Thirteen entries in POPRetreivalColumns order. Status, APOP, Port,
                    ' DownloadNewOnly, CheckEvery, LastUsed and LeaveOnServer are Integer columns;
                    ' the rest are strings. Constraint {LocalPostoffice, LocalMailbox, MailServer,
                    ' UserName} is {1, 2, 5, 6}.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(POPRetreivalColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(POPRetreivalColumns.LocalPostoffice, "LocalPostoffice", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(POPRetreivalColumns.LocalMailbox, "LocalMailbox", AdapterBase.ColumnDataType.String, 64, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(POPRetreivalColumns.APOP, "APOP", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(POPRetreivalColumns.Port, "Port", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(POPRetreivalColumns.MailServer, "MailServer", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(POPRetreivalColumns.UserName, "UserName", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(POPRetreivalColumns.Password, "Password", AdapterBase.ColumnDataType.String, 50, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(POPRetreivalColumns.DownloadNewOnly, "DownloadNewOnly", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(POPRetreivalColumns.CheckEvery, "CheckEvery", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(POPRetreivalColumns.LastUsed, "LastUsed", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(POPRetreivalColumns.LeaveOnServer, "LeaveOnServer", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(POPRetreivalColumns.DownloadedMessagesFile, "DownloadedMessagesFile", AdapterBase.ColumnDataType.String, 255, - 1, "")}, New Integer() {POPRetreivalColumns.LocalPostoffice, POPRetreivalColumns.LocalMailbox, POPRetreivalColumns.MailServer, POPRetreivalColumns.UserName})

                Case Tables.FilterCriteria
                    ' CriteriaId is stored under the name "FilterId". Values has size 2048, the
                    ' largest anywhere in this method. Frequency defaults to "1". The array lists
                    ' Postoffice before CriteriaId, although the enum gives CriteriaId=6 and
                    ' Postoffice=7. Constraint {CriteriaId, RuleID} is {6, 1}.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(FilterCriteriaColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterCriteriaColumns.RuleID, "RuleID", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterCriteriaColumns.Values, "Values", AdapterBase.ColumnDataType.String, 2048, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterCriteriaColumns.Type, "Type", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterCriteriaColumns.Description, "Description", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterCriteriaColumns.Frequency, "Frequency", AdapterBase.ColumnDataType.Integer, 0, - 1, "1"), _
                                                                                    New AdapterBase.AdapterColumnData(FilterCriteriaColumns.Postoffice, "Postoffice", AdapterBase.ColumnDataType.String, 128, - 2, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterCriteriaColumns.CriteriaId, "FilterId", AdapterBase.ColumnDataType.String, 128, - 2, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterCriteriaColumns.Mailbox, "Mailbox", AdapterBase.ColumnDataType.String, 128, - 2, "")}, New Integer() {FilterCriteriaColumns.CriteriaId, FilterCriteriaColumns.RuleID})

                Case Tables.FilterTask
                    ' TaskType is stored under the name "Type". TaskLocatorId, Account and Mailbox
                    ' carry -2 in the fifth argument. Constraint {TaskID, TaskLocatorId} is {1,
                    ' 5}.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(FilterTaskColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterTaskColumns.TaskID, "TaskID", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterTaskColumns.Values, "Values", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterTaskColumns.TaskType, "Type", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterTaskColumns.Description, "Description", AdapterBase.ColumnDataType.String, 128, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterTaskColumns.TaskLocatorId, "TaskLocatorId", AdapterBase.ColumnDataType.String, 128, - 2, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterTaskColumns.Account, "Account", AdapterBase.ColumnDataType.String, 128, - 2, ""), _
                                                                                    New AdapterBase.AdapterColumnData(FilterTaskColumns.Mailbox, "Mailbox", AdapterBase.ColumnDataType.String, 128, - 2, "")}, New Integer() {FilterTaskColumns.TaskID, FilterTaskColumns.TaskLocatorId})

                Case Tables.Settings
                    ' Name is listed before Value here, while the enum gives Value=2 and Name=3.
                    ' Constraint {Scope, Path, Name} is {0, 1, 3} and leaves out Value and Type.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(SettingsColumns.Path, "Path", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SettingsColumns.Name, "Name", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SettingsColumns.Value, "Value", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SettingsColumns.Scope, "Scope", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(SettingsColumns.Type, "Type", AdapterBase.ColumnDataType.Integer, 0, - 1, "")}, New Integer() {SettingsColumns.Scope, SettingsColumns.Path, SettingsColumns.Name})

                Case Tables.Server
                    ' Port defaults to "8088". Constraint {IPAddress, Port} is {0, 1}, so it holds
                    ' the address and port together.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(ServerColumns.IPAddress, "IPAddress", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ServerColumns.Port, "Port", AdapterBase.ColumnDataType.Integer, 0, - 1, "8088"), _
                                                                                    New AdapterBase.AdapterColumnData(ServerColumns.DisplayName, "DisplayName", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ServerColumns.Status, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, "")}, New Integer() {ServerColumns.IPAddress, ServerColumns.Port})

                Case Tables.Service
                    ' RunningState is stored under the name "Status". Constraint is ShortName
                    ' alone.
                    metadata = New TableSchema(New AdapterBase.AdapterColumnData() {New AdapterBase.AdapterColumnData(ServiceColumns.ShortName, "ShortName", AdapterBase.ColumnDataType.String, 255, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ServiceColumns.RunningState, "Status", AdapterBase.ColumnDataType.Integer, 0, - 1, ""), _
                                                                                    New AdapterBase.AdapterColumnData(ServiceColumns.DisplayName, "DisplayName", AdapterBase.ColumnDataType.String, 255, - 1, "")}, New Integer() {ServiceColumns.ShortName})

                ' Reached by any Tables value without a Case above, FilterAction among them. Also
                ' reached by an integer cast to Tables that matches no member. A new table kind
                ' needs a Case here as well as a member in Tables.
                Case Else
                    metadata = Nothing

                    ' The exception is built without a message, so it does not say which table was
                    ' requested.
                    Throw New NotImplementedException()
            End Select

            Return metadata
        End Function

        ''' <summary>
        ''' Identifiers for AddressMap columns. Values are implicit, running 0 to 4 in declaration
        ''' order. Reordering or inserting members renumbers them and changes what every Constraint
        ''' built from them refers to.
        ''' </summary>
        Public Enum AddressMapColumns
            SourceAddress
            DestinationAddress
            Scope
            Account
            Status
        End Enum

        ''' <summary>
        ''' UserName=0 through Description=5; the Auth schema happens to list its columns in this
        ''' same order.
        ''' </summary>
        Public Enum AuthColumns
            UserName
            Status
            Password
            Account
            Rights
            Description
        End Enum

        ''' <summary>
        ''' DirectoryEntryID=0 through MailAddress=5, listed in the Directory schema in the same
        ''' order.
        ''' </summary>
        Public Enum DirectoryColumns
            DirectoryEntryID
            EntryType
            DisplayName
            Account
            DirectoryLocatorID
            MailAddress
        End Enum

        ''' <summary>
        ''' Values run from FilterEntryID=0 to Order=9. Order is the only column given -6 in the
        ''' Filters schema.
        ''' </summary>
        Public Enum FilterColumns
            FilterEntryID
            Status
            CriteriaID
            ActionID
            Description
            Note
            DefaultOperator
            Account
            Mailbox
            Order
        End Enum

        ''' <summary>
        ''' Status=0 through Mailbox=8. CriteriaId (6) maps to the stored name "FilterId" and comes
        ''' after Postoffice in the schema array.
        ''' </summary>
        Public Enum FilterCriteriaColumns
            Status
            RuleID
            Values
            Type
            Description
            Frequency
            CriteriaId
            Postoffice
            Mailbox
        End Enum

        ''' <summary>
        ''' Status=0 through Mailbox=7. TaskType (3) maps to the stored name "Type".
        ''' </summary>
        Public Enum FilterTaskColumns
            Status
            TaskID
            Values
            TaskType
            Description
            TaskLocatorId
            Account
            Mailbox
        End Enum

        ''' <summary>
        ''' RecipientAddress=0 through Postoffice=4; GroupName is 2, which the Group Constraint
        ''' uses.
        ''' </summary>
        Public Enum GroupColumns
            RecipientAddress
            GroupFile
            GroupName
            GroupStatus
            Postoffice
        End Enum

        ''' <summary>
        ''' Address=0, Postoffice=1, Mailbox=2. ListMemberColumns gives Postoffice and Mailbox other
        ''' values (3 and 4), so the two enums are not interchangeable even where member names
        ''' match.
        ''' </summary>
        Public Enum GroupMemberColumns
            Address
            Postoffice
            Mailbox
        End Enum

        ''' <summary>
        ''' Thirty-nine members, ListName=0 through AccountName=38. Several map to stored names
        ''' without the List prefix, so a member name is not always the column name.
        ''' </summary>
        Public Enum ListColumns
            ListName
            ListType
            ListStatus
            ListDescription
            ListHeaderAnnotationStatus
            ListHeaderAnnotation
            ListFooterAnnotationStatus
            ListFooterAnnotation
            ListModeratorAddress
            ListAddress
            SubscribeMessageFileStatus
            SubscribeMessageFile
            UnsubscribeMessageFileStatus
            UnsubscribeMessageFile
            SubjectSuffixStatus
            SubjectSuffix
            SubjectPrefixStatus
            SubjectPrefix
            Owner
            HelpMessageFileStatus
            HelpMessageFile
            RemovalMessageFileStatus
            RemovalMessageFile
            ReplyToMode
            MaxMessageSize
            PostingMode
            SubScriptionMode
            AuthenticationMode
            Password
            DigestMode
            DigestMailbox
            DigestAnnotationMode
            DigestAttachmentMode
            DigestMessageSeparationMode
            DigestSchedulingStatus
            DigestSchedulingMode
            DigestSchedulingInterval
            FromAddressMode
            AccountName
        End Enum

        ''' <summary>
        ''' Status=1 and Role=2, although the ListMember schema lists Role first; Postoffice=3 and
        ''' Mailbox=4.
        ''' </summary>
        Public Enum ListMemberColumns
            Address
            Status
            Role
            Postoffice
            Mailbox
        End Enum

        ''' <summary>
        ''' Mailbox=0 through Postoffice=5. The Mailbox Constraint uses Postoffice (5) and Mailbox
        ''' (0), in that order.
        ''' </summary>
        Public Enum MailboxColumns
            Mailbox
            Status
            SizeLimit
            RedirectStatus
            RedirectAddress
            Postoffice
        End Enum

        ''' <summary>
        ''' ConfigurationColumns takes its four values from these, so renumbering here renumbers
        ''' those as well.
        ''' </summary>
        Public Enum OptionsColumns
            Scope
            Query
            OptionName
            OptionValue
        End Enum

        ''' <summary>
        ''' SystemGlobal=0, Postoffice=1, Mailbox=2. GetTableSchema does not refer to it; there the
        ''' Options Scope column is declared only as Integer.
        ''' </summary>
        Public Enum OptionsScope
            SystemGlobal
            Postoffice
            Mailbox
        End Enum

        ''' <summary>
        ''' Status=0 through DownloadedMessagesFile=12, in the same order as the POPRetrieval schema
        ''' array.
        ''' </summary>
        Public Enum POPRetreivalColumns
            Status
            LocalPostoffice
            LocalMailbox
            APOP
            Port
            MailServer
            UserName
            Password
            DownloadNewOnly
            CheckEvery
            LastUsed
            LeaveOnServer
            DownloadedMessagesFile
        End Enum

        ''' <summary>
        ''' FolderType is value 3. It is the only member of any *Columns enum here with no entry in
        ''' its table's schema.
        ''' </summary>
        Public Enum PostofficesColumns
            Name
            Status
            Account
            ''' <summary>
            ''' Not a column of the postoffice table: a value given for it is not stored.
            ''' </summary>
            FolderType
        End Enum

        ''' <summary>
        ''' One enum serves five table kinds: AdminAccess, SMTPAccess, SMTPDeny, POPAccess and
        ''' POPDeny. Their schemas differ only in sizes, never in identifiers.
        ''' </summary>
        Public Enum ProtocolAccessColumns
            AddressMask
            Status
            AccessRight
            Account
            Mode
        End Enum

        ''' <summary>
        ''' TargetDomainName=0, BannedDomainName=1, Status=2, Account=3.
        ''' </summary>
        Public Enum SMTPBlacklistColumns
            TargetDomainName
            BannedDomainName
            Status
            Account
        End Enum

        ''' <summary>
        ''' DomainName=0 through [Alias]=10, matching the order of the Domain schema array.
        ''' </summary>
        Public Enum SMTPDomainColumns
            DomainName
            Status
            RedirectionStatus
            RedirectionHosts
            Account
            RetainMode
            PollForMessages
            UpStreamHost
            PollInterval
            AliasMode
            ''' <summary>
            ''' Brackets are needed because Alias is a reserved word in Visual Basic. A qualified
            ''' reference such as SMTPDomainColumns.Alias, as in GetTableSchema, needs none.
            ''' </summary>
            [Alias]
        End Enum

        ''' <summary>
        ''' Column names the INI file adapter uses for the Options table; each is the OptionsColumns
        ''' column of the same position.
        ''' </summary>
        Public Enum ConfigurationColumns
            ''' <summary>
            ''' Assigned from OptionsColumns rather than written as literals, so they follow any
            ''' renumbering there: ScopeType=0, SectionName=1, IniValuesName=2, IniValuesValue=3.
            ''' </summary>
            ScopeType = OptionsColumns.Scope
            SectionName = OptionsColumns.Query
            IniValuesName = OptionsColumns.OptionName
            IniValuesValue = OptionsColumns.OptionValue
        End Enum

        ''' <summary>
        ''' Single member, Administration=0; GetTableSchema does not refer to it.
        ''' </summary>
        Public Enum POFolderTypes
            Administration
        End Enum

        ''' <summary>
        ''' Values of "Directory Provisioning Status" under Providers\Address Map.
        ''' </summary>
        Public Enum DirectoryProvisioning
            ''' <summary>
            ''' Disabled=0 and Enabled=1, by declaration order.
            ''' </summary>
            Disabled
            Enabled
        End Enum

        ''' <summary>
        ''' Allowed is set to 1 and no member has 0, so an AdminAccessStatus variable left at its
        ''' default value of 0 matches no named member.
        ''' </summary>
        Public Enum AdminAccessStatus
            Allowed = 1
        End Enum

        ''' <summary>
        ''' Single member, AdminTool=0.
        ''' </summary>
        Public Enum AdminAccessCommunications
            AdminTool
        End Enum

        ''' <summary>
        ''' IPAddress=0, Port=1, DisplayName=2, Status=3. The Server Constraint is the first two.
        ''' </summary>
        Public Enum ServerColumns
            IPAddress
            Port
            DisplayName
            Status
        End Enum

        ''' <summary>
        ''' ShortName=0, RunningState=1, DisplayName=2. RunningState maps to the stored name
        ''' "Status".
        ''' </summary>
        Public Enum ServiceColumns
            ShortName
            RunningState
            DisplayName
        End Enum

        ''' <summary>
        ''' Value=2 comes before Name=3 here, the opposite of the Settings schema array. The
        ''' Settings Constraint uses Scope, Path and Name, values 0, 1 and 3.
        ''' </summary>
        Public Enum SettingsColumns
            Scope
            Path
            Value
            Name
            Type
        End Enum

        ''' <summary>
        ''' Computer=0 and User=1.
        ''' </summary>
        Public Enum SettingsScopes
            Computer
            User
        End Enum

        Public Enum SettingsTypes
            ''' <summary>
            ''' Because Undefined is set to -1, implicit numbering continues from it: Container=0,
            ''' StringValue=1, NumericValue=2, BinaryValue=3.
            ''' </summary>
            Undefined = - 1
            Container
            StringValue
            NumericValue
            BinaryValue
        End Enum

        ''' <summary>
        ''' Values run from Postoffice=0 to AdminAccess=24 in declaration order. FilterAction (19)
        ''' is a member, but GetTableSchema has no Case for it. Inserting a member anywhere but the
        ''' end renumbers every later one.
        ''' </summary>
        Public Enum Tables
            Postoffice
            Auth
            Domain
            AddressMap
            Options
            Directory
            Mailbox
            Filters
            List
            ListMember
            Group
            GroupMember
            SMTPAccess
            SMTPDeny
            POPAccess
            POPDeny
            SMTPBlacklist
            POPRetrieval
            FilterCriteria
            FilterAction
            FilterTask
            Settings
            Server
            Service
            AdminAccess
        End Enum

        ''' <summary>
        ''' Plain holder with public fields. It checks nothing: Columns and Constraint may be
        ''' Nothing, and Constraint may name identifiers that have no entry in Columns.
        ''' </summary>
        Public Class TableSchema
            ''' <summary>
            ''' One entry per column. Entry order need not match identifier order, so look entries
            ''' up by the identifier each carries.
            ''' </summary>
            Public Columns As AdapterBase.AdapterColumnData()
            ''' <summary>
            ''' Column identifiers, in the order given, from the same *Columns enum as Columns.
            ''' Every schema GetTableSchema builds sets it, but the optional constructor argument
            ''' lets it be Nothing.
            ''' </summary>
            Public Constraint As Integer()

            ''' <summary>
            ''' Leaves both fields Nothing; code using this constructor must assign Columns and
            ''' Constraint itself.
            ''' </summary>
            Public Sub New()
            End Sub

            ''' <summary>
            ''' Stores the arrays passed in by reference without copying them, so later changes to
            ''' those arrays show through this instance.
            ''' </summary>
            Public Sub New(ByVal SchemaColumns As AdapterBase.AdapterColumnData(), Optional ByVal SchemaConstraint As Integer() = Nothing)
                Me.Columns = SchemaColumns
                Me.Constraint = SchemaConstraint
            End Sub
        End Class
    End Class
End Namespace
