' Drives the document tab of the export setup: it fills a combo box with the methods the connector
' offers, builds one link row for each parameter of the chosen method, and saves or loads the rows
' as release links. Loading reads the saved method name first, picks that method, rebuilds the
' rows and only then fills their source text, because sources are matched to rows by destination
' ID. Constant text is stored encrypted under a "\r\r" prefix, and a lone "{@Name}" that names an
' index field is stored as a field link. The combo box's Tag holds the last accepted method, so a
' user change can be confirmed or reverted.
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Galtarix.Torrovio.ConnectorInterface
Imports Galtarix.Torrovio.Export.Exceptions
Imports Galtarix.ReleaseLib
Imports Galtarix.TAPCommon.TAPControls
Imports Galtarix.TAPCommon.TAPEncryption
Imports Galtarix.TAPCommon.TAPLib

Public Class DocumentSetup
    Private _docTAPLinks As TAPLinks
    Private _methodsComboBox As ComboBox
    Private _connector As IConnector
    Private _setupData As IReleaseSetupDataNet
    Private _crypto As AscentDataCrypto
    ''' <summary>
    ''' Set only to False in the shown code, at the end of LoadDocumentTab.
    ''' </summary>
    Private _methodRemovedOnLoad As Boolean = False
    ''' <summary>
    ''' Selected index before the last refill, or after the last accepted change; -1 when nothing
    ''' was selected.
    ''' </summary>
    Private _previousMethodIndex As Integer = 0

    Public Sub New(ByVal connector As IConnector, ByVal setupData As IReleaseSetupDataNet)
        Me._connector = connector
        Me._setupData = setupData
        Me._crypto = New AscentDataCrypto(setupData)
    End Sub

    Public WriteOnly Property documentTAPLinks() As TAPLinks
        Set(ByVal value As TAPLinks)
            Me._docTAPLinks = value
            ' Init needs the setup data, so the grid is bound as soon as it is assigned, before
            ' any tab method runs.
            Me._docTAPLinks.Init(Me._setupData)
        End Set
    End Property

    Public WriteOnly Property MethodsComboBox() As ComboBox
        Set(ByVal value As ComboBox)
            _methodsComboBox = value
        End Set
    End Property

    ''' <summary>
    ''' Expects a selected method, which VerifyDocumentTab checks; the method name is written before
    ''' the links.
    ''' </summary>
    Friend Sub SaveDocumentTab()
        Me.SaveMethod()
        Me._crypto.SaveObjectID()
        Me.SaveTAPLinksFields()
    End Sub

    Private Sub SaveMethod()
        '
        ' Get selected method from combobox
        '
        Dim selectedMethod As IMethod = CType(_methodsComboBox.SelectedItem, IMethod)
        '
        ' Write method name to connector setup
        '
        CustomPropsUtil.WriteCustomProperty(_setupData.CustomProperties, "MethodName", selectedMethod.Name)
    End Sub

    Friend Sub InitDocumentTab()
        Me.FillMethodCombo()
        Me.InitDocumentTAPLinks()
    End Sub

    ''' <summary>
    ''' Rows must exist before their sources are filled, so the method is chosen and the grid
    ''' rebuilt before LoadTAPLinksFields runs; a saved name that no longer matches any method
    ''' leaves the grid empty of sources.
    ''' </summary>
    Friend Sub LoadDocumentTab()
        Dim loadTAPLinks As Boolean
        Dim methodName As String
        '
        ' Load Methods
        '
        Me.FillMethodCombo() ' load Method List Box
        '
        ' Load Selected Method
        '
        methodName = CustomPropsUtil.ReadCustomProperty(_setupData.CustomProperties, "MethodName")
        loadTAPLinks = Me.LoadMethodName(methodName)
        Me.InitDocumentTAPLinks() ' Initialize Grid
        If loadTAPLinks Then
            Me.LoadTAPLinksFields()
        End If

        _methodRemovedOnLoad = False
    End Sub
    ''' <summary>
    ''' Clears the grid and adds one unmapped row per parameter of the selected method, using the
    ''' parameter name as both ID and label; with no selection the grid is left empty.
    ''' </summary>
    Private Sub InitDocumentTAPLinks()
        Dim method As IMethod = CType(_methodsComboBox.SelectedItem, IMethod)
        _docTAPLinks.RemoveAllRows()

        Dim list As IEnumerable(Of Destination)

        If method IsNot Nothing Then
            ' Runs before the parameters are read; ConfirmMethodChange catches exceptions from the
            ' same call to warn the user before a change.
            method.Validate()

            list = From p In method.Parameters
                   Select New Destination With {
                       .ID = p.Name,
                       .DisplayName = p.Name,
                       .Required = False
                   }

            For Each dest As Destination In list
                _docTAPLinks.AddRow(dest, String.Empty)
            Next
        End If
    End Sub

    Private Sub LoadTAPLinksFields()
        Dim deletedAttributeFound = False

        ' ToList copies the links, so removing an empty link inside the loop leaves the iteration
        ' intact; destinations starting with "\t\t" are skipped.
        For Each link As ILink In _setupData.Links.Where(Function(l) Not (l.Destination.StartsWith("\t\t"))).ToList()
            Dim row As TAPLinksRow = _docTAPLinks.GetRowByID(link.Destination)

            If row IsNot Nothing Then
                If link.Source.StartsWith("\r\r") Then
                    row.SourceText = _crypto.Decrypt(link.Source.Substring("\r\r".Length))
                ElseIf link.SourceType = KfxLinkSourceType.KfxLinkSourceFields Then
                    row.SourceText = "{@" & link.Source & "}"
                Else
                    row.SourceText = link.Source
                End If
            ElseIf link.Source = String.Empty Then
                _setupData.Links.Remove(link.Destination)
            Else
                deletedAttributeFound = True
            End If
        Next

        ' Thrown only after the loop, so every link that still matches a row has already been
        ' loaded.
        If deletedAttributeFound Then
            Throw New LinkedAttributeDeletedException("Linked attribute not found")
        End If
    End Sub

    Private Sub SaveTAPLinksFields()
        For Each row As TAPLinksRow In _docTAPLinks.Rows
            Dim sourceStr As String = row.Source.Text
            Dim sourceType As KfxLinkSourceType = KfxLinkSourceType.KfxLinkSourceText

            ' Text without braces is constant text, so it is encrypted and prefixed. Text with
            ' braces, such as "{Repository Document ID}" or "A{@B}", is stored unencrypted, and
            ' so is an empty row, which loading then drops if its element is gone.
            If sourceStr <> String.Empty And Not sourceStr.Contains("{") And Not sourceStr.Contains("}") Then
                sourceStr = "\r\r" & _crypto.Encrypt(sourceStr)
            End If

            If sourceStr.StartsWith("{@") AndAlso sourceStr.EndsWith("}") Then
                ' Strips the leading "{@" and the closing "}": "{@Invoice}" has 10 characters, so
                ' Substring(2, 7) gives "Invoice".
                Dim fieldName = sourceStr.Substring(2, sourceStr.Length - 3)
                Dim field As IIndexField = _setupData.IndexFields.Where(Function(f) String.Equals(fieldName, f.Name, StringComparison.OrdinalIgnoreCase)).FirstOrDefault

                ' With no matching index field the text stays "{@Invoice}" and is saved as a text
                ' link.
                If field IsNot Nothing Then
                    sourceType = KfxLinkSourceType.KfxLinkSourceFields
                    sourceStr = fieldName

                End If
            End If

            _setupData.Links.Add(sourceStr, sourceType, row.Destination.ID)
        Next
    End Sub

    ''' <summary>
    ''' Returns True for an empty name, so a setup with no saved method still loads its links;
    ''' otherwise it is True only when a method ends up selected.
    ''' </summary>
    Private Function LoadMethodName(ByVal methodName As String) As Boolean
        If methodName <> "" Then

            If _methodsComboBox.SelectedItem Is Nothing Then
                ' Looks up by exact, case-sensitive name, and only when the refill left nothing
                ' selected.
                _methodsComboBox.SelectedItem = _connector.GetMethods.Values.Where(Function(v) v.Name = methodName).FirstOrDefault()
            End If

            Return _methodsComboBox.SelectedItem IsNot Nothing
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks three rules in order: a method is selected, the grid's own check passes, and every
    ''' element of one table maps to fields of one capture table.
    ''' </summary>
    Friend Sub VerifyDocumentTab()
        If _methodsComboBox.SelectedIndex < 0 Then
            Throw New MissingMethodException
        End If

        '
        ' Validate all mapped links
        '
        _docTAPLinks.Verify()

        Dim tableMapping As New Dictionary(Of String, String)
        For Each row As TAPLinksRow In _docTAPLinks.Rows
            Dim tableName As String
            ' Destinations of the form "Lines().Amount" belong to table element "Lines"; rows
            ' without "()." are skipped.
            Dim dot = row.Destination.ID.IndexOf("().")
            If dot <> -1 Then
                tableName = row.Destination.ID.Substring(0, dot)
                ' Each "{@Field}" in the source is checked; for "{@Qty} x {@Price}" both Qty and
                ' Price must come from the same table as every other field mapped into "Lines".
                Dim matching As Match = Regex.Match(row.Source.Text, "{@([^}]*)}")
                While matching.Success
                    Dim fld As IIndexField = _setupData.IndexFields.Where(Function(f) String.Compare(f.Name, matching.Groups(1).Value, StringComparison.OrdinalIgnoreCase) = 0).FirstOrDefault
                    ' Names that match no index field are ignored here.
                    If fld IsNot Nothing Then
                        If tableMapping.ContainsKey(tableName) Then
                            If tableMapping(tableName) <> fld.TableName Then
                                Throw New Exceptions.InvalidTableMappingException(tableName)
                            End If
                        Else
                            tableMapping(tableName) = fld.TableName
                        End If
                    End If
                    matching = matching.NextMatch()
                End While
            End If

        Next

        ' Release needs a row whose source includes "{Repository Document ID}"; without one the
        ' setup is rejected.
        Dim reposIDRow As TAPLinksRow = _docTAPLinks.Rows.FirstOrDefault(Function(r) r.Source.Text.Contains("{Repository Document ID}"))

        If reposIDRow Is Nothing Then
            Throw New Exceptions.RepositoryIdMissingException()
        End If
    End Sub

    Friend Sub FillMethodCombo()
        '
        ' Initialize method combo box
        '
        _methodsComboBox.DisplayMember = "Name"
        _methodsComboBox.ValueMember = "Name"

        Dim previousSelectedMethod As IMethod = Nothing

        ' Remembers the current selection before Clear removes it, so it can be restored after the
        ' refill.
        If _methodsComboBox.SelectedIndex >= 0 Then
            _previousMethodIndex = _methodsComboBox.SelectedIndex
            previousSelectedMethod = CType(_methodsComboBox.SelectedItem, IMethod)
        Else
            _previousMethodIndex = -1
        End If

        _methodsComboBox.Items.Clear()
        '
        ' Retrieves all methods and adds them to the Method combo.
        '
        For Each method As KeyValuePair(Of String, IMethod) In _connector.GetMethods()
            _methodsComboBox.Items.Add(method.Value)
        Next

        If _methodsComboBox.Items.Count > 0 AndAlso previousSelectedMethod IsNot Nothing Then
            ' Reselects the method that equals the remembered one among the connector's methods;
            ' if none equals it, nothing is selected.
            _methodsComboBox.SelectedItem = _connector.GetMethods.Values.Where(Function(x) x.Equals(previousSelectedMethod)).FirstOrDefault
        End If

    End Sub

    ' Returns true if method change is acceptable and documentTAPLinks should be reinit
    Private Function ConfirmMethodChange() As Boolean

        Dim method As IMethod = CType(_methodsComboBox.SelectedItem, IMethod)

        If method IsNot Nothing Then
            Try
                method.Validate()
            Catch ex As Exception
                Dim err As String = String.Format(My.Resources.MethodValidationError, method.Name, ex.Message)
                Logger.Log(err, 0, False, Logger.TraceLevel.WARNING)

                ' Show message
                MessageBox.Show(err, My.Resources.ConnectorName, MessageBoxButtons.OK, MessageBoxIcon.Error)

                Return False
            End Try
        End If

        If _docTAPLinks.HasLinkedRows Then
            Dim dr As DialogResult

            dr = MessageBox.Show(My.Resources.ChangeMethod,
                                  My.Resources.ConnectorName,
                                  MessageBoxButtons.OKCancel,
                                  MessageBoxIcon.Exclamation)

            If dr = DialogResult.OK Then
                Return True
            Else
                Return False
            End If
        Else
            ' current method has no mapped links
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns False only when the user refuses and the selection is put back to the Tag.
    ''' </summary>
    Friend Function HandleMethodUserChange() As Boolean
    '
    ' This function handles user's change in selected Method. 
    ' If user agrees - type change is accepted. Otherwise selected item is reverted to original.
    '
        If _methodsComboBox.SelectedItem IsNot Nothing AndAlso Not CType(_methodsComboBox.SelectedItem, IMethod).Equals(CType(_methodsComboBox.Tag, IMethod)) Then

            If ConfirmMethodChange() Then
                ' The grid is rebuilt for the new method and Tag updated only after the user
                ' accepts.
                _previousMethodIndex = _methodsComboBox.SelectedIndex
                InitDocumentTAPLinks() ' Initialize Document Links
                _methodsComboBox.Tag = _methodsComboBox.SelectedItem
            Else
                _methodsComboBox.SelectedItem = _methodsComboBox.Tag
                Return False
            End If
        End If

        Return True
    End Function

    Private Function CompareMethods(ByVal method1 As Object, ByVal method2 As Object) As Boolean
        If method1 Is Nothing Then Return True
        Return Not CType(_methodsComboBox.Tag, IMethod).Equals(CType(_methodsComboBox.SelectedItem, IMethod))
    End Function

End Class

Namespace Exceptions

''' <summary>
''' Carries the name of the table element whose fields came from different capture tables.
''' </summary>
Friend Class InvalidTableMappingException
    Inherits Exception
    Public ElementName As String

    Public Sub New(ByVal elementName As String)
        Me.ElementName = elementName
    End Sub
End Class

Friend Class RepositoryIdMissingException
    Inherits Exception
End Class

End Namespace
