' Pairs an extension identifier string with one scenario-counter object, written as the
' ExtensionId and Scenarios elements. Both members are reference types, so leaving either Nothing
' drops its element from the serialized XML.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class ArrayOfUpdateExtensionUsageItemType

        Private extensionIdField As String

        ''' <summary>
        ''' Despite the array-like type name, this holds a single
        ''' ArrayOfExtensionUsageScenarioCounterType instance, so each item carries exactly one
        ''' scenario name and count.
        ''' </summary>
        Private scenariosField As ArrayOfExtensionUsageScenarioCounterType

        '''<remarks/>
        Public Property ExtensionId() As String
            Get
                Return Me.extensionIdField
            End Get
            Set(ByVal value As String)
                Me.extensionIdField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Scenarios() As ArrayOfExtensionUsageScenarioCounterType
            Get
                Return Me.scenariosField
            End Get
            Set(ByVal value As ArrayOfExtensionUsageScenarioCounterType)
                Me.scenariosField = value
            End Set
        End Property
    End Class
End Namespace
