' Represents one rule change as one of three operations deriving from an empty MustInherit base:
' delete by rule id, set a rule, or create a rule. The base lists all three subclasses with
' XmlInclude. A property or array typed as the base can therefore hold any mix of them, and the
' serializer records each one's concrete type with xsi:type. The set and create forms carry the
' same RuleType payload, so only the chosen class distinguishes the two operations.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types"), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(CreateRuleOperationType)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(DeleteRuleOperationType)), _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(SetRuleOperationType))> _
    Public MustInherit Class RuleOperationType
    End Class


    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class DeleteRuleOperationType
        Inherits RuleOperationType

        ''' <summary>
        ''' Deleting needs only the identifier string, not a full RuleType; it is omitted from the
        ''' XML when Nothing.
        ''' </summary>
        Private ruleIdField As String

        '''<remarks/>
        Public Property RuleId() As String
            Get
                Return Me.ruleIdField
            End Get
            Set(ByVal value As String)
                Me.ruleIdField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class SetRuleOperationType
        Inherits RuleOperationType

        ''' <summary>
        ''' Same shape as CreateRuleOperationType.Rule; switching between the two classes changes
        ''' the operation without changing the payload.
        ''' </summary>
        Private ruleField As RuleType

        '''<remarks/>
        Public Property Rule() As RuleType
            Get
                Return Me.ruleField
            End Get
            Set(ByVal value As RuleType)
                Me.ruleField = value
            End Set
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/types")> _
    Public Class CreateRuleOperationType
        Inherits RuleOperationType

        ''' <summary>
        ''' Identical in shape to SetRuleOperationType.Rule; only the class name recorded by
        ''' xsi:type tells the two apart.
        ''' </summary>
        Private ruleField As RuleType

        '''<remarks/>
        Public Property Rule() As RuleType
            Get
                Return Me.ruleField
            End Get
            Set(ByVal value As RuleType)
                Me.ruleField = value
            End Set
        End Property
    End Class
End Namespace
