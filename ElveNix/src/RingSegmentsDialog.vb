' Lets the user split a consult's booked minutes into named segments and optionally save them as a
' template. The constructor fills a two-column grid from the consult's Raw list when it has items,
' otherwise from Segs. Edits, reordering and removals update a label that compares the sum of
' valid minutes with BookedMin. OnOk turns the grid rows into name/minutes dictionaries and
' records the template choice. It sets DialogResult OK only when that choice is valid, and the
' caller should read Segments, TemplateName and ForType only after that.
''' <summary>
''' A small modal dialog for breaking a consult's booked minutes into a
''' custom arrangement of speciality segments. Opens with the consult's
''' raw arrangement when it has one, otherwise with its segments. The two
''' columns are edited inline; the rows re-order and are removed with the
''' buttons down the side, and new rows are added in the grid. After OK,
''' the caller reads Segments, and TemplateName plus ForType say whether
''' the arrangement should become a template, and whether only for this
''' consult's appointment type.
''' </summary>
Friend NotInheritable Class RingSegmentsDialog : Inherits Form

    ''' <summary>The consult whose segments are being edited.</summary>
    Private ReadOnly _c As RingConsult

    ''' <summary>The grid showing Segment and Minutes columns.</summary>
    Private ReadOnly _grid As New DataGridView

    ''' <summary>The running booked / assigned total, under the grid.</summary>
    Private ReadOnly _total As New Label

    ''' <summary>Whether to save the arrangement as a template.</summary>
    Private ReadOnly _chkSave As New CheckBox

    ''' <summary>The template's name -- editable too, prefilled with the type (or arrangement) name.</summary>
    Private ReadOnly _txtName As New TextBox

    ''' <summary>Whether the template is used for every appointment of this consult's type.</summary>
    Private ReadOnly _chkType As New CheckBox

    ''' <summary>The segments at OK -- built by OnOk, read by the caller.</summary>
    Private ReadOnly _segments As New List(Of Dictionary(Of String, Object))

    ''' <summary>The template name at OK, or blank when not saving one.</summary>
    Private _templateName As String = ""
    ''' <summary>The segments entered, read after showing this dialog.</summary>
    Public ReadOnly Property Segments As List(Of Dictionary(Of String, Object))
        Get
            ' Returns the same list instance each time. OnOk clears and refills it before it
            ' checks the template name, so after an OK that is refused this list already holds
            ' rows.
            Return _segments
        End Get
    End Property

    ''' <summary>
    ''' Blank unless the save box was ticked at OK with a name that is not blank after trimming.
    ''' </summary>
    Public ReadOnly Property TemplateName As String
        Get
            Return _templateName
        End Get
    End Property

    ''' <summary>Whether the template (when saved) is for this consult type.</summary>
    Private _forType As Boolean = False
    Public ReadOnly Property ForType As Boolean
        Get
            Return _forType
        End Get
    End Property

    Public Sub New(c As RingConsult)
        _c = c
        Me.Text = "Segments for this consult"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowInTaskbar = False
        Me.Font = New Drawing.Font("Segoe UI", 9.5!)
        Me.ClientSize = New Drawing.Size(470, 470)
        _grid.Location = New Point(12, 12)
        _grid.Size = New Size(350, 270)
        _grid.RowHeadersVisible = False
        _grid.AllowUserToAddRows = True
        _grid.AllowUserToResizeRows = False
        _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        _grid.MultiSelect = False
        _grid.BackgroundColor = Color.White
        Dim colName As New DataGridViewTextBoxColumn
        colName.HeaderText = "Segment" : colName.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill : colName.MaxInputLength = 40
        Dim colMin As New DataGridViewTextBoxColumn
        colMin.HeaderText = "Minutes" : colMin.Width = 80
        _grid.Columns.Add(colName) : _grid.Columns.Add(colMin)
        ' Raw is used whenever it has any items, even if Segs differs. Minutes go in as text
        ' because both columns are text boxes, and the text is parsed back in UpdateTotal and
        ' OnOk.
        Dim rows As List(Of RingSegment) = If(_c.Raw.Count > 0, _c.Raw, _c.Segs)
        For Each s In rows
            _grid.Rows.Add(s.Name, s.Minutes.ToString)
        Next
        Me.Controls.Add(_grid)
        Dim bUp As Button = SideButton("Up", 12)
        Dim bDown As Button = SideButton("Down", 48)
        Dim bRemove As Button = SideButton("Remove", 84)
        AddHandler bUp.Click, Sub() MoveRow(-1)
        AddHandler bDown.Click, Sub() MoveRow(1)
        AddHandler bRemove.Click, Sub()
                                      Dim r As Integer = If(_grid.CurrentCell Is Nothing, -1, _grid.CurrentCell.RowIndex)
                                      ' The last grid row is the placeholder for new entries,
                                      ' because AllowUserToAddRows is True. Limiting r to
                                      ' below Count - 1 keeps it from being removed, which
                                      ' DataGridView does not allow.
                                      If r >= 0 AndAlso r < _grid.Rows.Count - 1 Then _grid.Rows.RemoveAt(r)
                                  End Sub
        _total.Location = New Point(12, 290)
        _total.Size = New Size(446, 40)
        Me.Controls.Add(_total)
        ' Called once here so the label shows the starting sum before any edit.
        UpdateTotal()
        ' CellValueChanged fires when an edit is committed, not on each keystroke, so the
        ' total lags until the user leaves the cell.
        AddHandler _grid.CellValueChanged, Sub() UpdateTotal()
        AddHandler _grid.RowsRemoved, Sub() UpdateTotal()

        _chkSave.Text = "Also save them as my template called:" : _chkSave.AutoSize = True _
                    : _chkSave.Location = New Point(12, 338) : Me.Controls.Add(_chkSave)
        _txtName.Location = New Point(30, 364) : _txtName.Size = New Size(428, 26) : _txtName.MaxLength = 60
        Dim nm As String = _c.Source
        ' Example: a Source of "Changed for this consult" or "" with a TypeName of "Physio"
        ' gives the prefilled name "Physio". Any other Source is used as it stands.
        If nm = "" OrElse nm = "Changed for this consult" Then nm = _c.TypeName
        _txtName.Text = nm : _txtName.Enabled = False : Me.Controls.Add(_txtName)
        _chkType.AutoSize = True : _chkType.Location = New Point(30, 396) : _chkType.Enabled = False _
                : _chkType.Text = If(_c.TypeName <> "", "and use it for every " & _c.TypeName & " appointment", _
                                     "and use it for this appointment type (none known)") : Me.Controls.Add(_chkType)
        AddHandler _chkSave.CheckedChanged, Sub()
                                                _txtName.Enabled = _chkSave.Checked
                                                ' The type box stays disabled when the consult has
                                                ' no TypeName, so ForType can only become True when
                                                ' a type is known.
                                                _chkType.Enabled = _chkSave.Checked AndAlso _c.TypeName <> ""
                                            End Sub

        Dim okB As New Button : okB.Text = "OK" : okB.Location = New Point(276, 430) : okB.Size = New Size(86, 30)
        Dim cancelB As New Button : cancelB.Text = "Cancel" : cancelB.Location = New Point(372, 430) _
                            : cancelB.Size = New Size(86, 30) : cancelB.DialogResult = DialogResult.Cancel
        AddHandler okB.Click, AddressOf OnOk
        Me.Controls.Add(okB)
        Me.Controls.Add(cancelB)
        Me.AcceptButton = okB
        Me.CancelButton = cancelB
    End Sub

    Private Function SideButton(text As String, y As Integer) As Button
        Dim b As New Button : b.Text = text : b.Location = New Point(372, y) : b.Size = New Size(86, 30)
        Me.Controls.Add(b)
        Return b
    End Function

    ''' <summary>
    ''' Swaps the two rows' cell values rather than moving row objects. The last index is the
    ''' new-entry placeholder, so neither end may reach it. Example: with three committed rows
    ''' Count is 4 and last is 3. Down on row 2 gives j = 3, and Up on row 0 gives j = -1, so
    ''' both exit.
    ''' </summary>
    Private Sub MoveRow(by As Integer)
        If _grid.CurrentCell Is Nothing Then Exit Sub
        Dim i As Integer = _grid.CurrentCell.RowIndex, j As Integer = i + by, last As Integer = _grid.Rows.Count - 1
        If i < 0 OrElse j < 0 OrElse i >= last OrElse j >= last Then Exit Sub
        For c As Integer = 0 To 1
            Dim tmp As Object = _grid.Rows(i).Cells(c).Value
            _grid.Rows(i).Cells(c).Value = _grid.Rows(j).Cells(c).Value
            _grid.Rows(j).Cells(c).Value = tmp
        Next
        ' Moving the current cell with the data lets repeated clicks keep moving the same
        ' segment.
        _grid.CurrentCell = _grid.Rows(j).Cells(0)
    End Sub

    ''' <summary>
    ''' Counts only whole numbers above zero, using the same filter as OnOk, so the total
    ''' matches what will be returned. Example: minutes of "20", "x", "0" and "15" sum to 35.
    ''' Names play no part.
    ''' </summary>
    Private Sub UpdateTotal()
        Dim sum As Integer = 0
        For Each r As DataGridViewRow In _grid.Rows
            If r.IsNewRow Then Continue For
            Dim m As Integer
            If Integer.TryParse(CStr(If(r.Cells(1).Value, "")), m) AndAlso m > 0 Then sum += m
        Next
        _total.Text = $"Booked {_c.BookedMin} min. These add up to {sum} min, and are fitted to the booking."
    End Sub

    Private Sub OnOk(s As Object, e As EventArgs)
        ' Commits a cell still being edited, so a value typed just before OK is included.
        _grid.EndEdit()
        _segments.Clear()
        For Each r As DataGridViewRow In _grid.Rows
            If r.IsNewRow Then Continue For
            Dim m As Integer
            ' A row whose minutes fail the check is dropped even if it has a name. A row with
            ' valid minutes but no name is kept with an empty name.
            If Integer.TryParse(CStr(If(r.Cells(1).Value, "")), m) AndAlso m > 0 Then
                _segments.Add(New Dictionary(Of String, Object) From {{"n", CStr(If(r.Cells(0).Value, "")).Trim}, {"m", m}})
            End If
        Next
        If _chkSave.Checked Then
            _templateName = _txtName.Text.Trim()
            ' Exits before DialogResult is set, so the dialog stays open for the user to fix
            ' the name or untick the box.
            If _templateName = "" Then
                MessageBox.Show(Me, "Give the template a name, or untick ""Also save them"".", _
                                "Segments", MessageBoxButtons.OK, MessageBoxIcon.Information) : Exit Sub
            End If
            _forType = _chkType.Checked
        Else
            ' Clearing both values means a later OK without the box ticked drops a choice made
            ' at an earlier, refused OK.
            _templateName = ""
            _forType = False
        End If
        ' Setting OK here is what ShowDialog returns to the caller. Close then ends the modal
        ' loop.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
