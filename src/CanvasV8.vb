' Rewrites every non-blank canvas document stored in the Canvas_Document table into a newer XML
' layout. Execute loads all documents first, then runs each through UpgradeDocument, checks the
' result by loading it through DocumentContent, recomputes its hash and saves it back.
' UpgradeDocument strips stored hashes and converts Enabled, EntityID, IsReadOnly and IsRequired
' settings on each top-level element into attributes, literal values or Dynamics entries. Those
' entries are bound to new local variables appended to the document's Variables list. VarIndex,
' Variables and VariableMap hold per-document state that UpgradeDocument resets on each call, so
' one instance upgrades documents strictly one at a time.
Imports System.Data.SqlClient
Imports System.IO
Imports ProspectDirector.Core.Canvas
Imports ProspectDirector.Services
Imports <xmlns="http://schemas.vendor.example/v6.0.0/canvas">
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">

Friend NotInheritable Class CanvasV8
    Implements IDbxAction

    Private Shared ReadOnly Log As Jade.Logging.ILog = Jade.Logging.LogManager.GetLogger(Of CanvasV8)()

    ''' <summary>
    ''' Used to build the xsi:nil attribute that UpgradeEntityID sets when no variable is bound.
    ''' </summary>
    Private Shared ReadOnly XSI As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"

    ''' <summary>
    ''' Element types, matched against the xsi:type value, whose Enabled child is converted by
    ''' UpgradeEnabled.
    ''' </summary>
    Private Shared ReadOnly HasEnabled As HashSet(Of String) = New HashSet(Of String) From {
            "ButtonElement",
            "HyperlinkElement",
            "ImageButtonElement",
            "FormButton"
    }

    ''' <summary>
    ''' Element types whose IsReadOnly child is converted by UpgradeReadOnly.
    ''' </summary>
    Private Shared ReadOnly HasReadOnly As HashSet(Of String) = New HashSet(Of String) From {
            "EntityDescriptionField",
            "EntityIconField",
            "EntityNameField",
            "EntityParentField",
            "EntityProcessField",
            "BooleanField",
            "DateField",
            "DecimalField",
            "Int32Field",
            "Int64Field",
            "StringField",
            "MultiSelectField",
            "SingleSelectField",
            "EntityField",
            "UserField",
            "TextField"
    }

    ''' <summary>
    ''' Element types whose IsRequired child is converted; this is the read-only list plus
    ''' BatchField.
    ''' </summary>
    Private Shared ReadOnly HasRequired As HashSet(Of String) = New HashSet(Of String) From {
            "EntityDescriptionField",
            "EntityIconField",
            "EntityNameField",
            "EntityParentField",
            "EntityProcessField",
            "BooleanField",
            "DateField",
            "DecimalField",
            "Int32Field",
            "Int64Field",
            "StringField",
            "MultiSelectField",
            "SingleSelectField",
            "EntityField",
            "UserField",
            "TextField",
            "BatchField"
    }

    ''' <summary>
    ''' Element types whose EntityID child is converted by UpgradeEntityID.
    ''' </summary>
    Private Shared ReadOnly HasEntityID As HashSet(Of String) = New HashSet(Of String) From {
            "BatchField",
            "EventHistoryView",
            "ReportElement"
    }

    ''' <summary>
    ''' Subset of HasEntityID that also gets a Scope sibling before EntityID: Global when EntityID
    ''' text is blank, Entity otherwise.
    ''' </summary>
    Private Shared ReadOnly AddScope As HashSet(Of String) = New HashSet(Of String) From {
            "BatchField",
            "ReportElement"
    }

    ''' <summary>
    ''' Counter behind the generated names var1, var2 and so on; reset per document, so numbering
    ''' restarts in each document.
    ''' </summary>
    Private VarIndex As Integer

    ''' <summary>
    ''' The current document's Variables element, to which AddCanvasVariable appends.
    ''' </summary>
    Private Variables As XElement

    ''' <summary>
    ''' Maps a trimmed expression text to the variable created for it, ignoring case, so "[[x]]" and
    ''' "[[X]]" on different elements share a single variable within one document.
    ''' </summary>
    Private ReadOnly VariableMap As Dictionary(Of String, Guid)

    Public Sub New()
        VariableMap = New Dictionary(Of String, Guid)(StringComparer.OrdinalIgnoreCase)
    End Sub

    Friend Sub Execute(dal As DAL, name As String)

        ' System settings are initialised before any document is read.
        dal.InitSystemSetting()
        ' All documents are read and the reading connection closed before any update runs.
        Dim documents As Dictionary(Of Guid, String) = Me.LoadDocuments(dal)
        For Each kv As KeyValuePair(Of Guid, String) In documents
            Dim id As Guid = kv.Key
            ' Errors raised while parsing or upgrading here happen outside the Try, so they
            ' produce no dump files.
            Dim content As String = UpgradeDocument(kv.Value)

            Try
                ' Loading the upgraded XML into DocumentContent both checks it against the object
                ' model and lets UpdateHash replace the hashes that UpgradeDocument removed.
                Dim doc As DocumentContent = DocumentContent.ToObject(content)
                doc.UpdateHash()
                content = DocumentContent.ToXML(doc)

            Catch ex As Exception
                ' Both versions are written to the working directory, named with the document
                ' GUID, and the rethrow ends the run; documents saved in earlier iterations stay
                ' saved.
                File.WriteAllText($"!{id:D}-new.xml", content)
                File.WriteAllText($"!{id:D}-old.xml", kv.Value)
                Throw
            End Try

            ' Each document is saved on its own connection, with no transaction spanning the loop.
            Me.SaveDocument(dal, id, content)
        Next

    End Sub

#Region "Implementation of IDbxAction"

    Private Sub IDbxAction_Execute(dal As DAL, name As String) Implements IDbxAction.Execute
        Me.Execute(dal, name)
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Returns every document keyed by DocumentID; rows whose content is empty or whitespace are
    ''' left out and so are never upgraded or saved.
    ''' </summary>
    Private Function LoadDocuments(dal As DAL) As Dictionary(Of Guid, String)

        Dim getallsql As String = <![CDATA[
SELECT [DocumentID], [Content]
FROM [dbo].[Canvas_Document];
]]>.Value

        Dim list As Dictionary(Of Guid, String) = New Dictionary(Of Guid, String)
        Using cn As SqlConnection = dal.CreateConnection()
            cn.Open()

            Using cm As SqlCommand = dal.CreateCommand(cn, getallsql)
                Using dr As SqlDataReader = cm.ExecuteReader()
                    While dr.Read
                        Dim id As Guid = dr.GetGuid(0)
                        Dim content As String = dr.GetString(1)

                        If Not String.IsNullOrWhiteSpace(content) Then
                            list.Add(id, content)
                        End If
                    End While
                End Using
            End Using

            cn.Close()
        End Using

        Return list
    End Function

    ''' <summary>
    ''' Overwrites the Content of one document, matched by DocumentID.
    ''' </summary>
    Private Sub SaveDocument(dal As DAL, id As Guid, content As String)

        Dim updatesql As String = <![CDATA[
UPDATE [dbo].[Canvas_Document]
SET [Content] = @content
WHERE [DocumentID] = @id;
]]>.Value

        Dim parameters As SqlParameter() = {
                New SqlParameter("@id", id),
                New SqlParameter("@content", content)
        }

        Using cn As SqlConnection = dal.CreateConnection()
            cn.Open()
            dal.ExecuteNonQuery(cn, updatesql, parameters)
            cn.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Returns the upgraded XML text; the steps run in a fixed order: remove the root Hash, reset
    ''' variable state, convert each element, then serialise.
    ''' </summary>
    Private Function UpgradeDocument(xml As String) As String

        Dim doc As XDocument = XDocument.Parse(xml)
        Dim root As XElement = doc.Root

        Dim hash As XElement = root.<Hash>.FirstOrDefault()
        If hash IsNot Nothing Then
            hash.Remove()
        End If

        ' Resetting here keeps variable numbering and expression reuse confined to the current
        ' document.
        Me.VarIndex = 0
        Me.VariableMap.Clear()
        Me.Variables = GetVariables(root)

        ' Only direct Element children of the root's Elements are visited; nested elements are not
        ' converted.
        For Each element As XElement In root.<Elements>.<Element>

            Dim type As String = element.@xsi:type

            If HasEnabled.Contains(type) Then
                UpgradeEnabled(element)
            End If

            If HasEntityID.Contains(type) Then
                UpgradeEntityID(element, AddScope.Contains(type))
            End If

            If HasReadOnly.Contains(type) Then
                UpgradeReadOnly(element)
            End If

            If HasRequired.Contains(type) Then
                UpgradeRequired(element)
            End If

            ' Element-level hashes are stripped too, since Execute recomputes them.
            Dim elemhash As XElement = element.<Hash>.FirstOrDefault()
            If elemhash IsNot Nothing Then
                elemhash.Remove()
            End If

        Next

        ' OmitDuplicateNamespaces keeps redundant namespace declarations off the nested literals
        ' added during conversion.
        Return doc.ToString(SaveOptions.OmitDuplicateNamespaces)
    End Function

#Region " Variable Upgraders "

    ''' <summary>
    ''' Replaces the Enabled child entirely: its Value becomes an Enabled attribute and its Text
    ''' becomes a Boolean variable bound through ClientPath "enabled"; both are emitted when both
    ''' are present. Example: Text "[[a]]" with Value "true" gives Attribute Enabled=true plus a
    ''' Property binding var1 to "enabled".
    ''' </summary>
    Private Sub UpgradeEnabled(element As XElement)

        Dim enabled As XElement = element.<Enabled>.FirstOrDefault()
        If enabled Is Nothing Then
            Exit Sub
        End If

        Dim [text] As XElement = enabled.<Text>.FirstOrDefault()

        Dim value As XElement = enabled.<Value>.FirstOrDefault()

        ' Text and Value are captured before the Enabled element is detached and emptied, so they
        ' stay readable afterwards.
        enabled.Remove()
        enabled.RemoveNodes()

        If Not String.IsNullOrWhiteSpace(value?.Value) Then
            AddAttribute(
                element,
                key:="Enabled",
                value:=value.Value.Trim())
        End If

        If Not String.IsNullOrWhiteSpace([text]?.Value) Then
            Dim variable As String = [text].Value.Trim()
            Dim varID As Guid

            If Not Me.VariableMap.TryGetValue(variable, varID) Then
                varID = AddCanvasVariable(variable, type:=Services.Variables.VariableType.Boolean)
                Me.VariableMap(variable) = varID
            End If

            AddClientDynamic(
                element,
                varID,
                path:="enabled")
        End If

    End Sub

    ''' <summary>
    ''' Keeps the EntityID element but empties it. Blank text, or exactly "[[~/id]]" (matched
    ''' case-sensitively, unlike VariableMap), leaves it as xsi:nil. Any other text creates or
    ''' reuses a Number variable bound through ServerPath "entityId".
    ''' </summary>
    Private Sub UpgradeEntityID(element As XElement, addScope As Boolean)

        Dim entityID As XElement = element.<EntityID>.FirstOrDefault()
        If entityID Is Nothing Then
            Exit Sub
        End If

        Dim [text] As XElement = entityID.<Text>.FirstOrDefault()

        ' This also drops the plain text content, so Text must be captured first.
        entityID.RemoveNodes()

        If [text] Is Nothing OrElse String.IsNullOrWhiteSpace([text].Value) Then

            If addScope Then
                entityID.AddBeforeSelf(<Scope>Global</Scope>)
            End If

            entityID.SetAttributeValue(
                name:=XSI + "nil",
                value:=True)
            Exit Sub
        End If

        If addScope Then
            ' The Entity scope is added before the "[[~/id]]" check, so that case ends with Scope
            ' Entity plus a nil EntityID.
            entityID.AddBeforeSelf(<Scope>Entity</Scope>)

        End If

        Dim variable As String = [text].Value.Trim()
        If variable.Equals("[[~/id]]") Then
            entityID.SetAttributeValue(
                name:=XSI + "nil",
                value:=True)
            Exit Sub
        End If

        Dim varID As Guid

        If Not Me.VariableMap.TryGetValue(variable, varID) Then
            varID = AddCanvasVariable(variable, type:=Services.Variables.VariableType.Number)
            Me.VariableMap(variable) = varID
        End If

        AddServerDynamic(
            element,
            varID,
            path:="entityId")

    End Sub

    ''' <summary>
    ''' Delegates to UpgradeBoolean only when IsReadOnly exists; UpgradeRequired below does the same
    ''' for IsRequired.
    ''' </summary>
    Private Sub UpgradeReadOnly(element As XElement)

        Dim [readOnly] As XElement = element.<IsReadOnly>.FirstOrDefault()

        If [readOnly] IsNot Nothing Then
            UpgradeBoolean(element, target:=[readOnly], path:="isReadOnly")
        End If

    End Sub

    Private Sub UpgradeRequired(element As XElement)

        Dim required As XElement = element.<IsRequired>.FirstOrDefault()

        If required IsNot Nothing Then
            UpgradeBoolean(element, target:=required, path:="isRequired")
        End If

    End Sub

    ''' <summary>
    ''' Keeps target in place but replaces its children with the trimmed Value text, then binds any
    ''' Text through a server path. Example: IsRequired with Text "[[r]]" and Value "false" becomes
    ''' &lt;IsRequired&gt;false&lt;/IsRequired&gt; plus a Property with ServerPath isRequired. If
    ''' Value is blank, the target is left empty.
    ''' </summary>
    Private Sub UpgradeBoolean(element As XElement, target As XElement, path As String)

        Dim [text] As XElement = target.<Text>.FirstOrDefault()

        Dim value As XElement = target.<Value>.FirstOrDefault()

        target.RemoveNodes()

        If Not String.IsNullOrWhiteSpace(value?.Value) Then
            target.Value = value.Value.Trim()
        End If

        If Not String.IsNullOrWhiteSpace([text]?.Value) Then
            Dim variable As String = [text].Value.Trim()
            Dim varID As Guid

            If Not Me.VariableMap.TryGetValue(variable, varID) Then
                varID = AddCanvasVariable(variable, Services.Variables.VariableType.Boolean)
                Me.VariableMap(variable) = varID
            End If

            AddServerDynamic(
                element,
                varID,
                path:=path)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Appends a nullable local variable whose LocalValue is the original expression text and
    ''' returns its new ID. Example: the third variable created in a document is named var3.
    ''' </summary>
    Private Function AddCanvasVariable(value As String, type As Services.Variables.VariableType) As Guid

        Me.VarIndex += 1

        Dim id As Guid = Guid.NewGuid()
        Dim name As String = $"var{Me.VarIndex}"

        Me.Variables.Add(<Variable>
                                 <ID><%= id.ToString(format:="D") %></ID>
                                 <Name><%= name %></Name>
                                 <Source><%= Services.Canvas.VariableSource.Local.ToString() %></Source>
                                 <IsNullable>true</IsNullable>
                                 <LocalValue><%= value %></LocalValue>
                                 <Type><%= type.ToString() %></Type>
                             </Variable>)

        Return id

    End Function

    ''' <summary>
    ''' Creates Attributes at the end of the element when it is missing; existing keys are not
    ''' checked, so each call adds a new entry.
    ''' </summary>
    Private Shared Sub AddAttribute(element As XElement, key As String, value As String)

        Dim attributes As XElement = element.<Attributes>.FirstOrDefault()
        If attributes Is Nothing Then
            attributes = <Attributes/>
            element.Add(attributes)
        End If

        attributes.Add(<Attribute>
                               <Key><%= key %></Key>
                               <Value><%= value %></Value>
                           </Attribute>)

    End Sub

    ''' <summary>
    ''' Client-side binding: the Property carries a ClientPath.
    ''' </summary>
    Private Shared Sub AddClientDynamic(element As XElement, varID As Guid, path As String)

        Dim dynamics As XElement = GetDynamics(element)
        dynamics.Add(<Property>
                             <VariableID><%= varID.ToString(format:="D") %></VariableID>
                             <ClientPath><%= path %></ClientPath>
                         </Property>)

    End Sub

    ''' <summary>
    ''' Server-side binding: the Property carries a ServerPath instead.
    ''' </summary>
    Private Shared Sub AddServerDynamic(element As XElement, varID As Guid, path As String)

        Dim dynamics As XElement = GetDynamics(element)
        dynamics.Add(<Property>
                             <VariableID><%= varID.ToString(format:="D") %></VariableID>
                             <ServerPath><%= path %></ServerPath>
                         </Property>)

    End Sub

    ''' <summary>
    ''' Returns the element's Dynamics, creating it once, so every binding on an element is
    ''' collected in a single Dynamics element.
    ''' </summary>
    Private Shared Function GetDynamics(element As XElement) As XElement

        Dim dynamics As XElement = element.<Dynamics>.FirstOrDefault()
        If dynamics Is Nothing Then
            dynamics = <Dynamics/>
            ' When created, Dynamics is placed directly after Attributes, or last when the
            ' element has none.
            Dim attributes As XElement = element.<Attributes>.FirstOrDefault()
            If attributes Is Nothing Then element.Add(dynamics) Else attributes.AddAfterSelf(dynamics)
        End If

        Return dynamics
    End Function

    ''' <summary>
    ''' Returns the root's Variables element, appending an empty one at the end of the root when
    ''' none exists.
    ''' </summary>
    Private Shared Function GetVariables(root As XElement) As XElement

        Dim variables As XElement = root.<Variables>.FirstOrDefault()
        If variables Is Nothing Then
            variables = <Variables/>
            root.Add(variables)
        End If

        Return variables
    End Function

#End Region

End Class
