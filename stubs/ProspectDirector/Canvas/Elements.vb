' Stand-in for the product library's canvas model (element classes), written from the tool's callers.
' Members not listed here survive a load/save round trip as unknown data (IExtensibleDataObject).
Namespace ProspectDirector.Core.Canvas.Common
    <DataContract(Namespace:=NS)> Public Class ButtonElement : Inherits Element
        <DataMember> Public Property OnClick As Action
    End Class
    <DataContract(Namespace:=NS)> Public Class HyperlinkElement : Inherits Element
        <DataMember> Public Property OnClick As Action
    End Class
    <DataContract(Namespace:=NS)> Public Class ImageButtonElement : Inherits Element
        <DataMember> Public Property OnClick As Action
    End Class
    <DataContract(Namespace:=NS)> Public Class TextElement : Inherits Element
        <DataMember> Public Property Text As String
    End Class
    <DataContract(Namespace:=NS)> Public Class RectangleElement : Inherits Element : End Class
    <DataContract(Namespace:=NS)> Public Class ChartElement : Inherits Element : End Class
    <DataContract(Namespace:=NS)> Public Class MarkupElement : Inherits Element : End Class
    <DataContract(Namespace:=NS)> Public Class EllipseElement : Inherits Element : End Class
    <DataContract(Namespace:=NS)> Public Class IsoscelesTriangle : Inherits Element : End Class
    <DataContract(Namespace:=NS)> Public Class RightTriangle : Inherits Element : End Class
    <DataContract(Namespace:=NS)> Public Class LineElement : Inherits Element : End Class
    <DataContract(Namespace:=NS)> Public Class ReportElement : Inherits Element : End Class
End Namespace

Namespace ProspectDirector.Core.Canvas.Forms
    <DataContract(Namespace:=NS)> Public Class FormButton : Inherits Element
        <DataMember> Public Property EnforceSecurity As Boolean
        <DataMember> Public Property Label As String
    End Class
    <DataContract(Namespace:=NS)> Public MustInherit Class FormField : Inherits Element
        ''' <summary>Stored as text: CanvasV8 leaves it empty where a variable binds it.</summary>
        <DataMember(Name:="IsRequired")> Private Required As String = XmlConvert.ToString(False)

        Public Property IsRequired As Boolean
            Get
                Return Required = XmlConvert.ToString(True)
            End Get
            Set(value As Boolean)
                Required = XmlConvert.ToString(value)
            End Set
        End Property
    End Class
    <DataContract(Namespace:=NS)> Public MustInherit Class ExtensionField : Inherits FormField
        <DataMember> Public Property ColumnID As Integer
        <DataMember> Public Property ColumnName As String
    End Class
    <DataContract(Namespace:=NS)> Public Class BooleanField : Inherits ExtensionField : End Class
    <DataContract(Namespace:=NS)> Public Class DateField : Inherits ExtensionField : End Class
    <DataContract(Namespace:=NS)> Public Class DecimalField : Inherits ExtensionField : End Class
    <DataContract(Namespace:=NS)> Public Class Int32Field : Inherits ExtensionField : End Class
    <DataContract(Namespace:=NS)> Public Class Int64Field : Inherits ExtensionField : End Class
    <DataContract(Namespace:=NS)> Public Class StringField : Inherits ExtensionField : End Class
    <DataContract(Namespace:=NS)> Public Class MultiSelectField : Inherits ExtensionField : End Class
    <DataContract(Namespace:=NS)> Public Class SingleSelectField : Inherits ExtensionField : End Class
    <DataContract(Namespace:=NS)> Public Class EntityField : Inherits ExtensionField : End Class
    <DataContract(Namespace:=NS)> Public Class UserField : Inherits ExtensionField : End Class
    <DataContract(Namespace:=NS)> Public Class EntityNameField : Inherits FormField : End Class
    <DataContract(Namespace:=NS)> Public Class EntityDescriptionField : Inherits FormField : End Class
    <DataContract(Namespace:=NS)> Public Class EntityProcessField : Inherits FormField : End Class
    <DataContract(Namespace:=NS)> Public Class BatchField : Inherits Element : End Class
    <DataContract(Namespace:=NS)> Public Class TextField : Inherits Element : End Class
    <DataContract(Namespace:=NS)> Public Class EntityIconField : Inherits Element : End Class
    <DataContract(Namespace:=NS)> Public Class EntityParentField : Inherits Element : End Class
End Namespace

Namespace ProspectDirector.Core.Canvas.Process
    <DataContract(Namespace:=NS)> Public Class ProcessState : Inherits Element : End Class
    <DataContract(Namespace:=NS)> Public Class ProcessDecisions : Inherits Element : End Class
    <DataContract(Namespace:=NS)> Public Class ProcessView : Inherits Element
        <DataMember> Public Property ShowKeys As Boolean
        <DataMember> Public Property ShowStages As Boolean
        <DataMember> Public Property ShowVisitedKeys As Boolean
        <DataMember> Public Property ShowVisitedStages As Boolean
    End Class
End Namespace

Namespace ProspectDirector.Core.Canvas.Views
    <DataContract(Namespace:=NS)> Public Class EventHistoryView : Inherits Element
        <DataMember> Public Property Scope As ProspectDirector.Services.Canvas.ElementContextScope

        ''' <summary>Gives the view its default design (default size 620 x 400).</summary>
        Public Sub LoadDesign()
            Attributes("Width") = "620"
            Attributes("Height") = "400"
        End Sub
    End Class
End Namespace
