Option Explicit On

Partial Public Class ISAMFile
    '' Summary:
    ''     Form2 - Edit/Add/View Data Fields
    Partial Private Class FormData
#Region "Changeable Form Variables"
#End Region
#Region "Form Variables"
        ' Summary:
        '     Data Edit buttons
        Private Sub BtnMore_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim idx As Integer                  'Index to the TextBox array
            Dim frmMore1 As FormMore            'More Text Form

            Dim btn As Button = CType(sender, Button)

            ' The first four characters of the button name are skipped, and the rest must be the
            ' field index. For example, a four-letter prefix followed by 12 gives 12. CInt throws
            ' if the remainder is not numeric.
            idx = CInt(Mid(btn.Name, 5))    'get index to textbox
            frmMore1 = New FormMore
            frmMore1.frmMore.Text = lblD(idx).Text 'same as LABEL
            frmMore1.txtLog.Text = CStr(fldD(idx).text)
            ' The larger editor enforces the same length limit as the field.
            frmMore1.txtLog.MaxLength = CInt(fldD(idx).maxLength)
            ' The text is written back only on OK. Cancel leaves the field unchanged.
            If frmMore1.ShowDialog(_font, _icon) = Windows.Forms.DialogResult.OK Then
                fldD(idx).Text = frmMore1.txtLog.Text    'put text in control
            End If
            Return
        End Sub
#End Region
    End Class

    Partial Private Class FormList

#Region "Form Variables"
        Dim _isamfile As ISAMFile
        Dim _font As Font           'App main font
        Dim _icon As Icon           'Form Icon
        Dim _mode As String         'Keyed or Seq
        Dim _firstRec As Long       'First Record Number to display from
        ''' <summary>
        ''' A value of 0 lists every record.
        ''' </summary>
        Dim _numRecs As Long        'Number of records to display (must be large to display all).
        ' MUST MATCH THESE ISAMFile CONSTANTS:
        ' tnString tnBoolean tnByte tnByteArray tnDateTime tnDBNull
        ' tnDecimal tnInteger tnInt16 tnInt32 tnInt64 tnLong tnShort
        WithEvents frmList1 As Form                  'Form1 Object
        WithEvents btnRefresh As Button             'Edit Refresh button
        WithEvents btnHelp As Button                'Edit Help button
        Dim txtFirstRec As TextBox
        Dim txtNumRecs As TextBox
        Dim lblFirstRec As Label
        Dim lblNumRecs As Label
        Dim lblMsg As Label                         'Error message
        WithEvents LV1 As ListView
        Dim PanL As Panel
        Dim PanR As Panel
        Dim PanB As Panel
        Dim SplitterB As Splitter
        Dim cxmLV1 As New ContextMenu()
#End Region
        ' Summary:
        '     Show a form for ISAMFile records
        Public Sub ShowDialog(ByVal IsamFile As ISAMFile, ByVal Font As Font, _
          ByVal inIcon As Drawing.Icon, ByVal Mode As String, _
          ByVal FirstRec As Long, ByVal NumRecs As Long)
            ' These are set before BldFormControls, which reads _icon, _font, _mode and the column
            ' descriptions.
            _isamfile = IsamFile
            _font = Font
            _icon = inIcon
            _mode = Mode
            _firstRec = FirstRec
            _numRecs = NumRecs

            ' Controls must exist before ShowDialog, because the Load handler fills them.
            BldFormControls(Font)                        'build form screen
            frmList1.Text = "List File Data - " & Mode
            frmList1.ShowDialog()                        'show the form (modal)
        End Sub
        ' Summary:
        '     form1 loads: populate listview
        Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles frmList1.Load
            ' txtFirstRec exists only in Seq mode.
            If _mode = "Seq" Then
                txtFirstRec.Text = CStr(_firstRec)
            End If
            txtNumRecs.Text = CStr(_numRecs)
            lblMsg.Text = FillLVData()
        End Sub
        Private Function FillLVData() As String
            ' Each fill replaces the whole list, so Refresh does not append.
            LV1.Items.Clear()

            Dim tDataRow As DataRow = _isamfile.NewRow
            If _mode = "Keyed" Then
                _isamfile.GetFirstKey(tDataRow, ISAMRecLock.No)   'initial record
            Else 'Seq: get last rec or specified
                ' A first record of 0 means start at the first sequential record.
                If _firstRec = 0 Then
                    _isamfile.GetFirstSeq(tDataRow, ISAMRecLock.No)   'initial record
                Else
                    ' Scan forward from the requested RRN, skipping NotFound slots. If the
                    ' requested RRN is 5, records 5 and 6 are NotFound and 7 is OK, the list
                    ' starts at 7. Past LastRRN the list stays empty with no message.
                    Dim idx As Long = _firstRec
                    Do While True
                        If idx > _isamfile.LastRRN Then Return ""     'no record found
                        _isamfile.GetRRN(idx, tDataRow, ISAMRecLock.No)
                        If _isamfile.Status.OK Then Exit Do
                        If Not _isamfile.Status.NotFound Then _
                            Return _isamfile.Status.ErrStr    'return other errors
                        idx += 1
                    Loop
                End If
            End If
            ' EOF or NotFound on the first read means nothing to list, which is not an error.
            If Not (_isamfile.Status.OK) Then
                If Not (_isamfile.Status.EOF Or _isamfile.Status.NotFound) Then
                    Return ("Error reading first record:" & _isamfile.Status.ErrStr)
                End If
                'EOFs are as expected (may be 1st time). Leave GUI form blank!
            Else
                ' A NotFound from a next read ends the loop just as EOF does. Other errors return
                ' from inside the loop below.
                Do Until (_isamfile.Status.EOF Or _isamfile.Status.NotFound)
                    FillLVRow(tDataRow)           'add the current record to the listview
                    ' Count is checked only after a row is added, so it is at least 1 here. A
                    ' _numRecs of 0 never matches and every record is listed, as the "0=All"
                    ' caption says. A _numRecs of 3 stops after the third row.
                    If LV1.Items.Count = _numRecs Then
                        Return ("Maxumum requested number (" & LV1.Items.Count & ") reached.")
                    End If
                    ' Each list item keeps its row in Tag, so every read gets a fresh DataRow
                    ' instead of refilling the one just stored.
                    tDataRow = _isamfile.NewRow       'create a new DataRow
                    If _mode = "Keyed" Then
                        _isamfile.GetNextKey(tDataRow, ISAMRecLock.No)    'get next record
                    Else
                        _isamfile.GetNextSeq(tDataRow, ISAMRecLock.No)    'get next record
                    End If
                    If Not (_isamfile.Status.OK) Then
                        If Not (_isamfile.Status.EOF Or _isamfile.Status.NotFound) Then
                            Return ("Error reading first record:" & _isamfile.Status.ErrStr)
                        End If
                    End If
                Loop                    'read more records
            End If                  'is no error from GetFirst() call
            Return ("")             'return no error
        End Function
        '
        ' Summary:
        '     add a record to the LV1 listview
        Private Function FillLVRow(ByVal inRow As DataRow) As String
            Dim tLVItem As New ListViewItem
            Dim dataTyp As String
            Dim colDataRow As Object
            Dim numDataCol As Integer = _isamfile.DataColDesc.Length

            If _mode = "Seq" Then
                ' Status.RRN belongs to the latest read, so this must be called right after each
                ' read and before the next one.
                tLVItem.Text = CStr(_isamfile.Status.RRN)
            End If
            'go thru the columns to be included in listview
            For collidx As Integer = 0 To numDataCol - 1
                colDataRow = ""
                ' Columns described as DBNull are always shown as empty. Otherwise the value's
                ' actual type decides the formatting. A type not listed below also shows as empty.
                If _isamfile.DataColDesc(collidx).DataTypeName <> tnDBNull Then
                    dataTyp = inRow.Item(collidx).GetType.Name
                    If dataTyp = tnDBNull Then
                        colDataRow = ""                         'convert DBNULL to empty string
                    ElseIf dataTyp = tnBoolean Then
                        colDataRow = inRow.Item(collidx).ToString
                    ElseIf dataTyp = tnByte Then
                        colDataRow = inRow.Item(collidx)
                    ElseIf dataTyp = tnByteArray Then
                        colDataRow = HexToStr(CType(inRow.Item(collidx), Byte()))
                    ElseIf dataTyp = tnDateTime Then
                        colDataRow = inRow.Item(collidx).ToString
                    ElseIf dataTyp = tnDecimal Then
                        colDataRow = inRow.Item(collidx)
                    ElseIf _
                          dataTyp = tnInt16 OrElse dataTyp = tnShort Then
                        colDataRow = inRow.Item(collidx)
                    ElseIf _
                          dataTyp = tnInt32 OrElse dataTyp = tnInteger Then
                        colDataRow = inRow.Item(collidx)
                    ElseIf _
                          dataTyp = tnInt64 OrElse dataTyp = tnLong Then
                        colDataRow = inRow.Item(collidx)
                    ElseIf dataTyp = tnString Then
                        colDataRow = inRow.Item(collidx)
                    End If
                End If
                ' In Seq mode the item text already holds the RRN, so every data column becomes a
                ' subitem. In Keyed mode the first data column is the item text. This keeps cells
                ' aligned with the headers, which have an RRN column only in Seq mode.
                If (collidx = 0 And _mode = "Keyed") Then
                    tLVItem.Text = colDataRow     'Main column title (first one)
                Else
                    tLVItem.SubItems.Add(colDataRow)  'other columns to the right
                End If
            Next collidx
            ' EditRecs reads this row back to find the record to edit.
            tLVItem.Tag = inRow
            LV1.Items.Add(tLVItem)
            Return ""
        End Function

        ' Summary:
        '     Initialize the form, define the controls and the layout/behavior
        Private Sub BldFormControls(ByVal Font As Font)
            Const formIdealHeightMax As Integer = 20
            Const formIdealWidthMax As Integer = 20
            Const formIdealWidthMin As Integer = 20
            Const vertSpacer As Integer = 2       'pixels between lines of text
            Const maxTextWidth As Integer = 800   'largest width of text box
            Const txtMaxWidth As Integer = 500    'width of text boxes
            Const holdDecLen As Integer = decW      'size of decimal (for width calc)
            Dim holdDateLen As Integer = dateW    'Size of date field (for date calc)
            Const ctlLeft As Integer = 300        'left margins of controls
            Dim formIdealSuggestedHeight As Integer = 400 'Form "width from"
            Dim y As Integer                    'Current top of display
            Dim x As Integer                    'left position of current item
            Dim controlheight As Integer        'current control height
            Dim iLW As Integer                  'the label width
            Dim iTxtW As Integer                'the text box width

            frmList1 = New Form
            If Not (_icon Is Nothing) Then frmList1.Icon = _icon           'if form icon is to be changed

            Dim fontLbl As Font = _font      'Caption font
            Dim fontTxt As Font = _font      'TextBox font
            Dim numDataCol As Integer = _isamfile.DataColDesc.Length     'Number of columns
            y = formIdealHeightMax            'margin
            '
            'Panels and Splitter to divide the form into areas
            '
            PanB = New Panel
            PanB.Parent = frmList1
            PanB.Height = 25
            PanB.Dock = DockStyle.Bottom
            PanB.BorderStyle = BorderStyle.Fixed3D
            SplitterB = New Splitter
            SplitterB.Parent = frmList1
            SplitterB.Size = New Size(3, 489)
            SplitterB.Dock = DockStyle.Bottom
            PanL = New Panel
            PanL.Parent = frmList1
            PanL.Width = 200
            PanL.Dock = DockStyle.Left
            PanR = New Panel
            PanR.Parent = frmList1
            PanR.Width = 200
            PanR.Dock = DockStyle.Fill
            '
            'Listview (central part of display) displays the records during EDIT
            '
            LV1 = New ListView
            LV1.Parent = frmList1
            LV1.Dock = DockStyle.Fill
            ' Cleared first so menu items are not added twice if the form is rebuilt.
            cxmLV1.MenuItems.Clear()
            cxmLV1.MenuItems.Add("Edit", New System.EventHandler(AddressOf Me.mnuEdit_Click))
            cxmLV1.MenuItems.Add("Delete", New System.EventHandler(AddressOf Me.mnuDelete_Click))
            '
            'bring areas forward correctly
            '
            PanR.SendToBack()
            ' Docking is laid out from the back of the z-order. PanB docks first at the bottom,
            ' then the splitter above it, then PanL on the left, then PanR. LV1, added last, fills
            ' what is left.
            PanL.SendToBack()
            SplitterB.SendToBack()
            PanB.SendToBack()               'display bottom area last
            '
            'Create control for msg on top of status at bottom of the screen
            '
            lblMsg = New Label
            lblMsg.Text = ""
            lblMsg.Parent = PanB
            lblMsg.Dock = DockStyle.Fill
            '
            'Listview setup and column headers rows
            '
            LV1.View = View.Details             'a multicolumn view with headers (table)
            LV1.LabelEdit = False               'NO cell editing
            LV1.AllowColumnReorder = True       'user can drag column headers
            LV1.CheckBoxes = False              'no checkboxes in cell
            LV1.FullRowSelect = True            'allow select all columns in row
            LV1.GridLines = False               'no grid cell delimeters
            ' No sorting, so rows stay in the order they were read.
            LV1.Sorting = System.Windows.Forms.SortOrder.None 'leaves rows in record# order if col # header clicked
            'add a RRN column
            Dim colTitle As String              'column title for column #2 (next col will be in same loop)
            Dim wid As Integer                  'width of listview column
            ' The RRN column exists only in Seq mode, matching FillLVRow.
            If _mode = "Seq" Then
                colTitle = "RRN"
                wid = CalcWid(colTitle.Length, fontTxt, maxTextWidth)
                LV1.Columns.Add(colTitle, wid, System.Windows.Forms.HorizontalAlignment.Right)
            End If
            Dim align As HorizontalAlignment    'Left, center or right alignment
            'loop thru defined fields (table: isam.DataColDesc) and set listview column headings for each column
            For idx As Integer = 0 To numDataCol - 1
                'Calc Width of column (using Lbl font) based on col heading width
                colTitle = _isamfile.DataColDesc(idx).Caption
                iLW = CInt(GetLabelWidth(colTitle, fontLbl))
                ' The label width is capped at 500 pixels.
                If iLW > txtMaxWidth Then iLW = txtMaxWidth   'double chk just in case
                align = HorizontalAlignment.Left
                'calc column width of data values based on font and constant strings above
                Select Case _isamfile.DataColDesc(idx).DataTypeName
                    Case tnBoolean : iTxtW = CalcWid(5, fontTxt, maxTextWidth)
                    Case tnByte : iTxtW = CalcWid(byteW, fontTxt, maxTextWidth)
                    Case tnByteArray : iTxtW = CalcWid(32, fontTxt, maxTextWidth)
                    Case tnDateTime : iTxtW = CalcWid(holdDateLen, fontTxt, maxTextWidth)
                    Case tnDecimal : iTxtW = CalcWid(holdDecLen, fontTxt, maxTextWidth)
                        align = HorizontalAlignment.Right
                    Case _
                    tnInt16, tnShort : iTxtW = CalcWid(int16W, fontTxt, maxTextWidth)
                        align = HorizontalAlignment.Right
                    Case _
                    tnInt32, tnInteger : iTxtW = CalcWid(int32W, fontTxt, maxTextWidth)
                        align = HorizontalAlignment.Right
                    Case _
                    tnInt64, tnLong : iTxtW = CalcWid(int64W, fontTxt, maxTextWidth)
                        align = HorizontalAlignment.Right
                    Case tnString : iTxtW = CalcWid(16, fontTxt, maxTextWidth)
                End Select
                'Select width based on data or label width
                iTxtW = CInt(iTxtW * 0.6)           'calc average characters
                wid = iLW + 10
                If iTxtW > wid Then wid = iTxtW
                LV1.Columns.Add(colTitle, wid, align)
            Next                                'add next column
            '
            'Build the First Record row
            '
            x = PanL.Location.X + formIdealWidthMin
            y = PanL.Location.Y + formIdealHeightMax
            ' txtFirstRec and lblFirstRec are created only in Seq mode. Every use of them is
            ' guarded by the same mode check.
            If _mode = "Seq" Then
                BldLabel(lblFirstRec, PanL, "First Record Number (0=1st):", fontLbl, New Point(x, y), True)
                wid = lblFirstRec.Location.X + lblFirstRec.Width + formIdealWidthMax
                If wid > ctlLeft Then wid = ctlLeft
                y += lblFirstRec.Height + 5
                BldTextBox(txtFirstRec, PanL, 9, 9, x, y, maxTextWidth, controlheight, fontTxt)
                wid = txtFirstRec.Location.X + txtFirstRec.Width + formIdealWidthMax
                If wid > ctlLeft Then wid = ctlLeft
                y += controlheight + vertSpacer 'line down to next control
            End If
            '
            'Build Num Records row
            '
            BldLabel(lblNumRecs, PanL, "Number of Records (0=All):", fontLbl, New Point(x, y), True)
            wid = lblNumRecs.Location.X + lblNumRecs.Width + formIdealWidthMax
            If wid > ctlLeft Then wid = ctlLeft
            y += lblNumRecs.Height + 5
            BldTextBox(txtNumRecs, PanL, 9, 9, x, y, maxTextWidth, controlheight, fontTxt)
            wid = txtNumRecs.Location.X + txtNumRecs.Width + formIdealWidthMax
            If wid > ctlLeft Then wid = ctlLeft
            y += controlheight + vertSpacer 'line down to next control
            '
            'refresh and Help buttons
            '
            BldButton(btnRefresh, PanL, "Refresh", Font, New Point(formIdealWidthMin, y))
            BldButton(btnHelp, PanL, "Help", Font, LocBtnRight(btnRefresh, CInt(btnRefresh.Width / 2)))
            wid = btnRefresh.Location.X + btnRefresh.Width + formIdealWidthMax
            If wid > formIdealHeightMax Then wid = formIdealHeightMax
            y += btnRefresh.Height + 20             'set down to msg row
            '
            'Set the form size for minimum
            '
            frmList1.Width = formIdealSuggestedHeight
            If frmList1.Width < ctlLeft Then frmList1.Width = ctlLeft
            If frmList1.Width < formIdealHeightMax Then frmList1.Width = formIdealHeightMax
            frmList1.Height = y + formIdealWidthMax 'add bottom margin space (form "width to")
            If frmList1.Height < ctlLeft Then frmList1.Height = ctlLeft
        End Sub

        ' Summary:
        '     Refresh the listview with new requested values
        Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
                Handles btnRefresh.Click
            ' Validation runs before the text is parsed. On error the old list and values stay and
            ' only the message changes.
            lblMsg.Text = EditFields()
            If lblMsg.Text <> "" Then
                Beep()
            Else
                ' The CLng calls run only after EditFields found plain digits.
                If _mode = "Seq" Then _firstRec = CLng(txtFirstRec.Text)
                _numRecs = CLng(txtNumRecs.Text)
                lblMsg.Text = FillLVData()
            End If
        End Sub
        ' Summary:
        '     Edit the screen input fields (Text boxes and radio buttons)
        Private Function EditFields() As String
            Dim errstr As String

            ' The first-record box is checked before the count box. Only the first failing field
            ' gets focus and a message.
            If _mode = "Seq" Then
                txtFirstRec.Text = Trim(txtFirstRec.Text)
                If txtFirstRec.Text = "" Then
                    txtFirstRec.Focus()
                    Return ("Value cannot be blank.")
                End If
                errstr = CheckDigits(txtFirstRec.Text, False)
                If errstr <> "" Then
                    txtFirstRec.Focus()
                    Return ("Value must be digits (0-9).")
                End If
            End If

            txtNumRecs.Text = Trim(txtNumRecs.Text)
            If txtNumRecs.Text = "" Then
                txtNumRecs.Focus()
                Return ("Value cannot be blank.")
            Else
                errstr = CheckDigits(txtNumRecs.Text, False)
                If errstr <> "" Then
                    txtNumRecs.Focus()
                    Return ("Value must be digits (0-9).")
                End If
            End If
            Return ("")
        End Function
        Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
                Handles btnHelp.Click
            Dim frmHelp As New FormListHelp
            frmHelp.ShowDialog(_isamfile, _font, _icon)  'show help form
        End Sub
        ' Summary:
        '     Event to call Edit routine when user double-clicks on row in LV1
        Private Sub LV1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LV1.DoubleClick
            EditRecs()      'Edit the record (reuses key from load above)
        End Sub

        ' Summary:
        '     Event (Right-Mouse-Up) to set the contect menu items for LV1 Edit or Delete
        Private Sub LV1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LV1.MouseUp
            Dim pos As New System.Drawing.Point(150, 16) 'Where the menu shows on LV1

            Dim rowIdxs As ListView.SelectedIndexCollection = LV1.SelectedIndices
            Dim rowIdx As Integer     'Selected row Index
            ' -1 marks that no row is selected.
            If rowIdxs.Count = 0 Then rowIdx = -1 Else rowIdx = rowIdxs(0)

            'define context mnu sets based on current record selected
            Select Case e.Button
                Case Windows.Forms.MouseButtons.Right      'if right click
                    If Not (rowIdx < 0) Then       'if on row
                        ' The menu is placed under the selected row rather than at the mouse.
                        pos.Y = LV1.SelectedItems(0).Bounds.Y + 16 'move Under row
                        cxmLV1.MenuItems(0).Enabled = True     '"&Edit"
                        cxmLV1.MenuItems(1).Enabled = True     '"&Delete"
                    End If
                    LV1.ContextMenu = cxmLV1    'set context menu 
                    cxmLV1.Show(LV1, pos)       'pops up, not under, the mouse
            End Select
            ' LV1 does not keep cxmLV1 as its own menu, so cxmLV1 appears only through the
            ' explicit Show above.
            LV1.ContextMenu = New ContextMenu
        End Sub
        Protected Sub mnuEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            EditRecs()
        End Sub
        Private Sub EditRecs()
            Dim dataRow As DataRow
            If LV1.SelectedIndices.Count = 0 Then Exit Sub
            For Each rowIdx As Integer In LV1.SelectedIndices
                If rowIdx < 0 Or rowIdx > LV1.Items.Count - 1 Then Continue For
                dataRow = CType(LV1.Items(rowIdx).Tag, DataRow)
                ' Re-read the record by the key in the stored row, with a lock, so the editor gets
                ' current data. NotFound means it is gone since the list was loaded and it is
                ' skipped.
                _isamfile.GetKey(dataRow, ISAMRecLock.Open) 'get current rec to change
                If _isamfile.Status.NotFound Then Continue For           'skip if not found
                If Not (_isamfile.Status.OK) Then
                    ' Any other error stops the loop, so the remaining selected rows are not
                    ' edited.
                    lblMsg.Text = "Error: " & _isamfile.Status.ErrStr 'issue 1 time error message
                    Exit Sub
                End If
                Dim frmData As New FormData()
                ' One modal editor opens per selected row, in turn.
                frmData.ShowDialog(_isamfile, dataRow, _font, _icon, "CHANGE")
            Next
        End Sub
        Protected Sub mnuDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            DeleteRecs()
        End Sub
    End Class

End Class
