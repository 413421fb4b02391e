' Stand-in for the product library's canvas model (ProspectDirector.Core.Canvas), written from the tool's callers.
Namespace ProspectDirector.Core.Canvas

    <DataContract(Name:="DocumentContent", Namespace:=NS)>
    Public Class DocumentContent
        Implements IExtensibleDataObject

        Private _attributes As Attributes
        Private _elements As List(Of Element)

        <DataMember> Public Property Attributes As Attributes
            Get
                If _attributes Is Nothing Then _attributes = New Attributes
                Return _attributes
            End Get
            Set(value As Attributes)
                _attributes = value
            End Set
        End Property
        <DataMember> Public Property Elements As List(Of Element)
            Get
                If _elements Is Nothing Then _elements = New List(Of Element)
                Return _elements
            End Get
            Set(value As List(Of Element))
                _elements = value
            End Set
        End Property
        <DataMember> Public Property Hash As String
        Public Property ExtensionData As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData

        ''' <summary>Hashes each element (own Hash cleared), then the document (own Hash cleared, element hashes included).</summary>
        Public Sub UpdateHash()
            For Each e In Elements
                e.Hash = Nothing
                e.Hash = ComputeHash(Serialize(GetType(Element), e))
            Next
            Hash = Nothing
            Hash = ComputeHash(ToXML(Me))
        End Sub

        Public Shared Function ToObject(xml As String) As DocumentContent
            Using reader = XmlReader.Create(New StringReader(xml))
                Return CType(CreateSerializer(GetType(DocumentContent)).ReadObject(reader), DocumentContent)
            End Using
        End Function

        Public Shared Function ToXML(doc As DocumentContent) As String
            Return Serialize(GetType(DocumentContent), doc)
        End Function

        Private Shared Function CreateSerializer(type As Type) As DataContractSerializer
            Return New DataContractSerializer(type, Element.GetKnownTypes())
        End Function

        Private Shared Function Serialize(type As Type, value As Object) As String
            Dim sb As New StringBuilder
            Using writer = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                CreateSerializer(type).WriteObject(writer, value)
            End Using
            Return sb.ToString()
        End Function

        Private Shared Function ComputeHash(text As String) As String
            Return Convert.ToBase64String(SHA256.HashData(Encoding.UTF8.GetBytes(text)))
        End Function
    End Class

End Namespace
