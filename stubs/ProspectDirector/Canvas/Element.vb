' Stand-in for the product library's canvas model (ProspectDirector.Core.Canvas), written from the tool's callers.
Namespace ProspectDirector.Core.Canvas

    Friend Module CanvasSchema
        Friend Const NS As String = "http://schemas.vendor.example/v6.0.0/canvas"
    End Module

    Public Enum CanvasType
        Form
        Form_Data_List
        Form_Data_Single
        Form_Data_File
    End Enum

    <CollectionDataContract(Name:="Attributes", ItemName:="Attribute", KeyName:="Key", ValueName:="Value", Namespace:=NS)>
    Public Class Attributes
        Inherits Dictionary(Of String, String)
    End Class

    <DataContract(Namespace:=NS), KnownType(NameOf(Element.GetKnownTypes))>
    Public MustInherit Class Element
        Implements IExtensibleDataObject

        Friend Shared ReadOnly KnownTypes As New List(Of Type)
        Private _attributes As Attributes

        Public Sub New()
            ID = Guid.NewGuid()
        End Sub

        <DataMember> Public Property Attributes As Attributes
            Get
                If _attributes Is Nothing Then _attributes = New Attributes
                Return _attributes
            End Get
            Set(value As Attributes)
                _attributes = value
            End Set
        End Property
        <DataMember> Public Property Hash As String
        <DataMember> Public Property ID As Guid
        Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData

        ''' <summary>Makes the serializer know every concrete Element subclass of this assembly.</summary>
        Public Shared Sub RegisterKnownTypes()
            SyncLock KnownTypes
                KnownTypes.Clear()
                KnownTypes.AddRange(GetType(Element).Assembly.GetTypes().Where(Function(t) t.IsSubclassOf(GetType(Element)) AndAlso Not t.IsAbstract))
            End SyncLock
        End Sub

        Friend Shared Function GetKnownTypes() As IEnumerable(Of Type)
            If KnownTypes.Count = 0 Then RegisterKnownTypes()
            Return KnownTypes
        End Function
    End Class

    <DataContract(Namespace:=NS)>
    Public Class Action
        Implements IExtensibleDataObject
        <DataMember> Public Property ID As String
        <DataMember> Public Property Parameters As List(Of ActionParameter)
        <DataMember> Public Property PluginID As String
        Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
    End Class

    <DataContract(Name:="Parameter", Namespace:=NS)>
    Public Class ActionParameter
        Implements IExtensibleDataObject
        <DataMember> Public Property Label As String
        <DataMember> Public Property Name As String
        <DataMember> Public Property Type As ProspectDirector.Services.Canvas.ParameterType
        <DataMember> Public Property Value As Object
        Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
    End Class

End Namespace
