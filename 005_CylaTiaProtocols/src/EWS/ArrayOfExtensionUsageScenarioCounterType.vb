' Holds one scenario name and a usage count for XML serialization in the messages namespace. Count
' is written only when CountSpecified is True, because the serializer pairs a value-type property
' with its XSpecified flag.
Imports System.Xml.Serialization

Namespace EWS
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"), _
     System.SerializableAttribute(), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://schemas.microsoft.com/exchange/services/2006/messages")> _
    Public Class ArrayOfExtensionUsageScenarioCounterType

        Private scenarioNameField As String

        Private countField As Integer

        ''' <summary>
        ''' Starts False, so a new instance leaves Count out of the XML even after Count is
        ''' assigned; set this True as well. On deserialization the serializer sets it True when a
        ''' Count element was present.
        ''' </summary>
        Private countFieldSpecified As Boolean

        '''<remarks/>
        Public Property ScenarioName() As String
            Get
                Return Me.scenarioNameField
            End Get
            Set(ByVal value As String)
                Me.scenarioNameField = value
            End Set
        End Property

        '''<remarks/>
        Public Property Count() As Integer
            Get
                Return Me.countField
            End Get
            Set(ByVal value As Integer)
                Me.countField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()> _
        Public Property CountSpecified() As Boolean
            Get
                Return Me.countFieldSpecified
            End Get
            Set(ByVal value As Boolean)
                Me.countFieldSpecified = value
            End Set
        End Property
    End Class
End Namespace
