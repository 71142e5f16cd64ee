Namespace Administration

    ''' <summary>
    ''' Values held (as text) in Setting.ControlState: 0 disabled, 1 enabled, 2 inherited from the
    ''' enclosing scope.
    ''' </summary>
    Public Enum SettingState
        Disabled = 0
        Enabled = 1
        Inherited = 2
    End Enum

    ''' <summary>
    ''' Scope argument of SystemOption: the system-wide "GLOBAL" query, a postoffice name, or
    ''' "postoffice/mailbox".
    ''' </summary>
    Public Enum SystemOptionScope
        [Global] = 0
        Postoffice = 1
        Mailbox = 2
    End Enum

End Namespace
