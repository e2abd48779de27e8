' Lets the user pick one leaf tag from a parent-child tag tree, one level at a time, and add an
' optional comment. RenderTags builds one button for each tag whose ParentId matches the current
' level. Clicking a tag that has children pushes the current level onto _navStack and descends
' into it; clicking a leaf stores it as the selection and enables Save. The back button pops the
' stack to return up a level. Rendering any level clears the selection, so Save works only after a
' leaf on the visible level is clicked. With ForceSelection on, the cancel button and control box
' are hidden and closing is refused until Save or Cancel sets _allowClose.
Partial Public Class CallTagSelectionForm

    Private ReadOnly _tags As New List(Of CallTag)()
    ''' <summary>
    ''' Holds the parent id of each level the user descended from; Nothing entries stand for the
    ''' root, hence Integer?.
    ''' </summary>
    Private ReadOnly _navStack As New Stack(Of Integer?)()
    Private _currentParentId As Integer? = Nothing
    Private _selectedTag As CallTag = Nothing
    ''' <summary>
    ''' Set only by Save and Cancel just before Close, so FormClosing can tell those closes from any
    ''' other.
    ''' </summary>
    Private _allowClose As Boolean = False
    Private _forceSelection As Boolean = False

    Public Sub New(tags As IEnumerable(Of CallTag))
        If tags IsNot Nothing Then
            _tags.AddRange(tags)
        End If
        InitializeComponents()
        ' Nothing shows the root level, which is the tags whose ParentId has no value.
        RenderTags(Nothing)
    End Sub

    Public Property ForceSelection As Boolean
        Get
            Return _forceSelection
        End Get
        Set(value As Boolean)
            _forceSelection = value
            ' Applied on every set, so the visible controls follow the latest value.
            ApplyForceMode()
        End Set
    End Property

    Public ReadOnly Property SelectedTagId As Integer
        Get
            ' 0 means no leaf is selected, for example after navigating to another level.
            Return If(_selectedTag IsNot Nothing, _selectedTag.Id, 0)
        End Get
    End Property

    Public ReadOnly Property SelectedComment As String
        Get
            Return If(txtComment Is Nothing, "", txtComment.Text.Trim())
        End Get
    End Property

    Private Sub ApplyForceMode()
        ' ControlBox is changed only together with the button, and only when btnCancel exists.
        If btnCancel IsNot Nothing Then
            btnCancel.Visible = Not _forceSelection
            Me.ControlBox = Not _forceSelection
        End If
    End Sub

    Private Sub RenderTags(parentId As Integer?)
        _currentParentId = parentId
        ' Any earlier selection belonged to the previous level, so it is cleared and Save is
        ' disabled again.
        _selectedTag = Nothing
        btnSave.Enabled = False
        lblSelection.Text = ""

        pnlTags.SuspendLayout()
        pnlTags.Controls.Clear()

        ' Nullable.Equals treats Nothing as equal to Nothing, so the root call picks parentless
        ' tags; a plain = comparison with Nothing yields Nothing and would match none.
        Dim visibleTags As List(Of CallTag) = _tags.Where(Function(t) Nullable.Equals(t.ParentId, parentId)).ToList()

        ' The stack is non-empty only after a descent, so the root level shows no back button.
        btnBack.Visible = _navStack.Count > 0

        ' The early return skips AdjustTagButtonWidths because the panel holds no buttons.
        If visibleTags.Count = 0 Then
            Dim lblEmpty As New Label With {
                .AutoSize = True,
                .Text = "Нет подкатегорий",
                .Font = New Font("Segoe UI", 9.5F),
                .ForeColor = Color.Gray,
                .Margin = New Padding(4, 8, 4, 8)
            }
            pnlTags.Controls.Add(lblEmpty)
            pnlTags.ResumeLayout()
            Return
        End If

        For Each tagItem In visibleTags
            Dim hasChildren = TagHasChildren(tagItem.Id)

            Dim btn As New Button With {
                .Text = tagItem.Name,
                .AutoSize = False,
                .Height = 38,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = If(hasChildren, Color.White, AppTheme.BluePrimary),
                .ForeColor = If(hasChildren, Color.Black, Color.White),
                .Tag = tagItem,
                .TextAlign = ContentAlignment.MiddleLeft
            }
            btn.FlatAppearance.BorderSize = 1
            btn.FlatAppearance.BorderColor = AppTheme.BorderLight

            AddHandler btn.Click, AddressOf TagButton_Click
            pnlTags.Controls.Add(btn)
        Next

        pnlTags.ResumeLayout()
        ' Runs after ResumeLayout, using the panel's current ClientSize.
        AdjustTagButtonWidths()
    End Sub

    Private Sub TagButton_Click(sender As Object, e As EventArgs)
        Dim btn As Button = TryCast(sender, Button)
        Dim clickedTag As CallTag = TryCast(btn?.Tag, CallTag)
        If clickedTag Is Nothing Then Return

        ' Checked against the whole list: a tag with any child navigates instead of being
        ' selected.
        If TagHasChildren(clickedTag.Id) Then
            _navStack.Push(_currentParentId)
            RenderTags(clickedTag.Id)
        Else
            SelectLeafTag(clickedTag, btn)
        End If
    End Sub

    Private Sub SelectLeafTag(leafTag As CallTag, selectedButton As Button)
        _selectedTag = leafTag
        btnSave.Enabled = True
        lblSelection.Text = "Нажмите 'Сохранить' для подтверждения"
        For Each ctrl In pnlTags.Controls
            Dim b As Button = TryCast(ctrl, Button)
            ' Buttons that open a sub-level keep their white look.
            If b IsNot Nothing AndAlso Not TagHasChildren(CType(b.Tag, CallTag).Id) Then
                b.BackColor = AppTheme.BluePrimary
                b.ForeColor = Color.White
            End If
        Next
        If selectedButton IsNot Nothing Then
            selectedButton.BackColor = AppTheme.BluePrimary
            selectedButton.ForeColor = Color.White
        End If
    End Sub

    Private Function TagHasChildren(tagId As Integer) As Boolean
        ' Scans every tag on each call, so rendering n tags costs about n×n comparisons.
        Return _tags.Any(Function(t) t.ParentId.HasValue AndAlso t.ParentId.Value = tagId)
    End Function

    Private Sub AdjustTagButtonWidths()
        Const minWidth As Integer = 100
        ' Panel width minus 12, floored at 100; a 300-wide panel gives 288, an 80-wide one gives
        ' 100.
        Dim buttonWidth As Integer = Math.Max(minWidth, pnlTags.ClientSize.Width - 12)

        For Each ctrl In pnlTags.Controls
            Dim btn As Button = TryCast(ctrl, Button)
            If btn IsNot Nothing Then
                btn.Width = buttonWidth
            End If
        Next
    End Sub

    Private Sub btnBack_Click(sender As Object, e As EventArgs)
        ' An empty stack re-renders the root rather than failing on Pop.
        If _navStack.Count = 0 Then
            RenderTags(Nothing)
        Else
            Dim parentId As Integer? = _navStack.Pop()
            RenderTags(parentId)
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs)
        ' Save is disabled until a leaf is picked, so this message only covers a click that gets
        ' past that.
        If _selectedTag Is Nothing Then
            MessageBox.Show("Выберите тему звонка.", "Тегирование", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        _allowClose = True
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs)
        _allowClose = True
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub CallTagSelectionForm_FormClosing(sender As Object, e As FormClosingEventArgs)
        ' A refused close leaves the form open with its current level and selection intact.
        If _forceSelection AndAlso Not _allowClose Then
            e.Cancel = True
            MessageBox.Show("Требуется выбрать тему звонка.", "Тегирование", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

End Class
