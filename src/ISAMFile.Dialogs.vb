' Builds modal dialogs in code for the ISAM file editor: a confirmation dialog for deleting the
' rows selected in a list, an editable text dialog, and three read-only help windows, along with
' small structures and an enum. DeleteRecs copies the selected rows of LV1 into a FormItemDlt and
' shows it. On OK it finds each row's record through _isamfile.GetKey, deletes it, and then
' removes the row from the list. Each dialog class takes a font and icon in its ShowDialog,
' creates and lays out its controls there through BldFormControls, and shows the form modally. The
' confirmation and text dialogs return when a button sets the form's DialogResult.
Partial Public Class ISAMFile

    Partial Private Class FormList

        ''' <summary>
        ''' Copies LV1's columns with their text, width and alignment, so the confirmation list has
        ''' the same layout. It then copies the selected rows, asks for confirmation, and on OK
        ''' deletes each row's record from the file before removing the row from LV1. A cancelled
        ''' dialog leaves both the file and the list unchanged and reports this in lblMsg.
        ''' </summary>
        Private Sub DeleteRecs()
            Dim frmItemDlt As New FormItemDlt
            frmItemDlt.frmItemDlt1.Text = "Delete Records"
            frmItemDlt.LVDlt.Items.Clear()
            'add the columns to the delete list box
            Dim C As Integer
            For C = 0 To LV1.Columns.Count - 1
                frmItemDlt.LVDlt.Columns.Add(LV1.Columns(C).Text, LV1.Columns(C).Width, LV1.Columns(C).TextAlign)
            Next

            'copy all the selected rows into the delete listview
            Dim IX As Integer
            Dim SubIx As Integer
            Dim LVIs As ListViewItem
            ' Builds a fresh item for each selected row. Column 0 goes into Text and every later
            ' column becomes a SubItem, so with 3 columns an item gets its Text plus 2 subitems.
            ' The source row must have a subitem for each column, or the SubItems index fails.
            For Each IX In LV1.SelectedIndices
                Dim LVI As New System.Windows.Forms.ListViewItem
                For SubIx = 0 To LV1.Columns.Count - 1
                    If SubIx = 0 Then
                        LVI.Text = LV1.Items(IX).Text
                    Else
                        LVI.SubItems.Add(LV1.Items(IX).SubItems(SubIx).Text)
                    End If
                Next
                frmItemDlt.LVDlt.Items.Add(LVI)
            Next

            'show the form asking user to delete
            Dim DltResult As DialogResult = frmItemDlt.ShowDialog(_font, _icon)
            ' The result is already held in DltResult, so the form can be disposed before the
            ' result is tested; frmItemDlt is not used after this.
            frmItemDlt.frmItemDlt1.Dispose()
            If DltResult <> DialogResult.OK Then
                lblMsg.Text = "Delete cancelled."
                Exit Sub
            End If

            'if they delete then do it
            For SubIx = LV1.SelectedIndices.Count - 1 To 0 Step -1
                IX = LV1.SelectedIndices(SubIx)
                LVIs = LV1.Items(IX)
                Dim LVText As String = LVIs.Text
                ' The DataRow stored in the item's Tag is what GetKey uses to locate the matching
                ' record, so each row must be given its DataRow in Tag when it is loaded.
                Dim DR As DataRow = LVIs.Tag
                '2 - delete from the databases
                _isamfile.GetKey(DR, ISAMRecLock.Open)
                ' A record that is not found has nothing left to delete in the file, so this
                ' branch falls through and still removes the row from the list.
                If _isamfile.Status.NotFound = True Then
                ElseIf _isamfile.Status.OK = False Then
                    ' A row whose record could not be read or deleted stays in the list, and
                    ' lblMsg keeps only the last error when several rows fail.
                    lblMsg.Text = "Error reading File :" & _isamfile.Status.ErrStr
                    ' Skips the removal below, so the list keeps matching the file for rows that
                    ' failed.
                    Continue For
                Else
                    ' Delete takes no key and relies on the record GetKey has just read, so no
                    ' other file call may come between the two.
                    _isamfile.Delete()
                    If _isamfile.Status.OK = False Then
                        lblMsg.Text = "Error removing items from File:" & _isamfile.Status.ErrStr
                        Continue For
                    Else
                    End If
                End If
                '3 - delete from the control
                LV1.Items(IX).Remove()
            Next
        End Sub
        ''' <summary>
        ''' Puts a FormItemDlt's list into details view with full-row select and reorderable
        ''' columns, and turns off label editing and checkboxes. Sorting is off, so rows stay in the
        ''' order they were added.
        ''' </summary>
        Private Sub SetLVDlt(ByRef inF As FormItemDlt)
            With inF.LVDlt
                .View = View.Details
                .LabelEdit = False
                .AllowColumnReorder = True
                .CheckBoxes = False
                .FullRowSelect = True
                .GridLines = False
                .Sorting = SortOrder.None
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Wraps a plain Form created in code instead of inheriting from Form. Callers add columns and
    ''' items to LVDlt first and then call ShowDialog. LVDlt is created with its field and never
    ''' replaced, so whatever was added beforehand survives the layout step.
    ''' </summary>
    Private Class FormItemDlt
        Private _font As Font
        Private _icon As Icon
        Friend WithEvents frmItemDlt1 As New System.Windows.Forms.Form
        Friend WithEvents LVDlt As New System.Windows.Forms.ListView
        Private PnlB As Panel
        Private WithEvents btnDelete As Button
        Private WithEvents btnCancel As Button
        Private WithEvents LblMsg As Label

        ''' <summary>
        ''' Returns OK only when Delete is clicked. Cancel, or closing the window, returns Cancel
        ''' under standard WinForms modal behaviour.
        ''' </summary>
        Public Function ShowDialog(ByVal Font As System.Drawing.Font, ByVal inIcon As Icon) As System.Windows.Forms.DialogResult
            _font = Font
            _icon = inIcon
            BldFormControls(Font)
            Return frmItemDlt1.ShowDialog()
        End Function

        ''' <summary>
        ''' Load fires inside frmItemDlt1.ShowDialog, after BldFormControls has created LblMsg, so
        ''' the label exists when its text is set.
        ''' </summary>
        Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles frmItemDlt1.Load
            LblMsg.Text = "Press Delete to delete all of the listed records or press Cancel to exit without delete."
        End Sub

        ''' <summary>
        ''' Lays out the list above a bottom panel that holds the Delete and Cancel buttons and a
        ''' message label, then sizes the form to hold them. YPos is a running vertical position and
        ''' OffX the right edge needed for the list plus the right margin.
        ''' </summary>
        Private Sub BldFormControls(ByVal Font As Font)
            Dim MinFrmH = 300, MinFrmW = 400
            Dim MrgT = 20, MrgB = 20, MrgL = 20, MrgR = 20, MrgLn = 2
            Dim OffX As Integer
            Dim YPos As Integer

            'set the icon for this form to the main forms icon
            If Not (_icon Is Nothing) Then frmItemDlt1.Icon = _icon

            'start at the top margin
            YPos = MrgT

            With Me.LVDlt
                .Parent = frmItemDlt1
                .Dock = DockStyle.None
                ' The fixed size and location feed the OffX and YPos arithmetic below. Once Dock
                ' is Fill, the list takes whatever client area the bottom panel leaves.
                .Size = New Size(448, 248)
                .Location = New Point(MrgL, YPos)
                .View = View.Details
                .LabelEdit = False
                .AllowColumnReorder = True
                .CheckBoxes = False
                .FullRowSelect = True
                .GridLines = False
                .Sorting = SortOrder.None
                .Dock = DockStyle.Fill
                OffX = .Location.X + .Width + MrgR
                YPos += .Height + 20
            End With

            PnlB = New Panel
            ' PnlBHeight is a running height inside the panel. It starts at 20 as the gap above
            ' the buttons, which are placed at that Y.
            Dim PnlBHeight = 20
            With PnlB
                .Parent = frmItemDlt1
                .Font = Font
                .Location = New Point(MrgL, YPos)
                .AutoSize = False
                .Width = LVDlt.Width
                .Dock = DockStyle.Bottom
            End With

            BldButton(btnDelete, PnlB, "Delete", Font, New Point(20, PnlBHeight))

            ' Cancel is created at the origin first because its width is only known once it
            ' exists. The next line then places it 20 pixels in from the panel's right edge.
            BldButton(btnCancel, PnlB, "Cancel", Font, New Point(0, 0))
            'set the location after the controlsize has been determined
            btnCancel.Location = New Point(PnlB.Width - 20 - btnCancel.Width, PnlBHeight)
            ' Worked example: with a 23-pixel button, PnlBHeight becomes 20 + 23 + 20 = 63. The
            ' label goes at Y 63, and the panel ends up 63 + 75 = 138 high.
            PnlBHeight += btnDelete.Height + 20

            LblMsg = New Label
            With Me.LblMsg
                .Text = ""
                .Parent = PnlB
                .Dock = DockStyle.None
                .Size = New Size(LVDlt.Width - 40, 75)
                .Location = New Point(btnDelete.Location.X, PnlBHeight)
                PnlBHeight += .Height
            End With
            ' Setting the panel's height to the running total makes the bottom dock reserve
            ' exactly the space its controls use.
            PnlB.Height = PnlBHeight
            YPos += PnlB.Height

            'size the form so that all of the controls can fit on it
            frmItemDlt1.Width = MinFrmW
            ' The form starts at MinFrmW and widens to OffX only if that is larger. For example, a
            ' list 448 wide gives OffX = 20 + 448 + 20 = 488, so the form becomes 488 wide.
            If frmItemDlt1.Width < OffX Then frmItemDlt1.Width = OffX
            frmItemDlt1.Height = YPos + MrgB
            ' The height is the stacked content plus the bottom margin, but never less than
            ' MinFrmH (300).
            If frmItemDlt1.Height < MinFrmH Then frmItemDlt1.Height = MinFrmH
        End Sub

        ''' <summary>
        ''' Setting DialogResult on a modal form closes it, and ShowDialog returns this value.
        ''' </summary>
        Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
            frmItemDlt1.DialogResult = DialogResult.OK
        End Sub

        Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
            frmItemDlt1.DialogResult = DialogResult.Cancel
        End Sub

    End Class


    ''' <summary>
    ''' Follows the same pattern as FormItemDlt but holds an editable multi-line text box and a
    ''' single Accept button. Accept returns OK; closing the window is the only other way out and
    ''' returns Cancel.
    ''' </summary>
    Private Class FormMore
        Private _font As Font
        Private _icon As Icon
        Friend WithEvents frmMore As Form
        Friend txtLog As TextBox
        Private PnlB As Panel
        Private WithEvents btnAccept As Button
        Private WithEvents LblMsg As Label

        ''' <summary>
        ''' The form and txtLog are created here, not during layout, so a caller can fill or read
        ''' txtLog before and after ShowDialog.
        ''' </summary>
        Public Sub New()
            frmMore = New Form
            txtLog = New TextBox
        End Sub
        Public Function ShowDialog(ByVal Font As System.Drawing.Font, ByVal inIcon As Icon) As System.Windows.Forms.DialogResult
            _font = Font
            _icon = inIcon
            BldFormControls(Font)
            Return frmMore.ShowDialog()
        End Function
        Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles frmMore.Load
            LblMsg.Text = "Make changes and click the Accept button or click cancel."
        End Sub
        Private Sub BldFormControls(ByVal Font As Font)
            Dim MinFrmH = 300, MinFrmW = 400
            Dim MrgT = 20, MrgB = 20, MrgL = 20, MrgR = 20, MrgLn = 2
            Dim OffX As Integer
            Dim YPos As Integer

            'set the icon for this form to the main forms icon
            If Not (_icon Is Nothing) Then frmMore.Icon = _icon

            'start at the top margin
            YPos = MrgT

            ' Fill docking makes the text box take the space above the bottom panel. The size and
            ' location set next only feed the OffX and YPos sums.
            Me.txtLog.Parent = frmMore
            Me.txtLog.Dock = DockStyle.Fill 'take up the entire clientrectangle
            Me.txtLog.Size = New Size(448, 248)
            Me.txtLog.Location = New Point(MrgL, YPos)
            Me.txtLog.Multiline = True
            Me.txtLog.ReadOnly = False
            Me.txtLog.Font = Font
            Me.txtLog.ScrollBars = ScrollBars.Vertical

            OffX = txtLog.Location.X + txtLog.Width + MrgR
            YPos += txtLog.Height + 20

            PnlB = New Panel
            Dim PnlBHeight = 20
            With PnlB
                .Parent = frmMore
                .Font = Font
                .Location = New Point(MrgL, YPos)
                .AutoSize = False
                .Width = txtLog.Width
                .Dock = DockStyle.Bottom
            End With

            BldButton(btnAccept, PnlB, "Accept", Font, New Point(20, PnlBHeight))
            PnlBHeight += btnAccept.Height + 20

            LblMsg = New Label
            With Me.LblMsg
                .Text = ""
                .Parent = PnlB
                .Dock = DockStyle.None
                .Size = New Size(txtLog.Width - 40, 75)
                .Location = New Point(btnAccept.Location.X, PnlBHeight)
                PnlBHeight += .Height
            End With
            PnlB.Height = PnlBHeight
            YPos += PnlB.Height

            'size the form so that all of the controls can fit on it
            frmMore.Width = MinFrmW
            If frmMore.Width < OffX Then frmMore.Width = OffX
            frmMore.Height = YPos + MrgB
            If frmMore.Height < MinFrmH Then frmMore.Height = MinFrmH
        End Sub
        Private Sub btnAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAccept.Click
            frmMore.DialogResult = DialogResult.OK
        End Sub

    End Class


    ''' <summary>
    ''' Shows a read-only help text for the key-entry screen in a modal window. ShowDialog stores
    ''' the file, font and icon, builds a text box filling the window, and shows it. Because of the
    ''' Fill dock, the margin fields have no effect on where the text box ends up.
    ''' </summary>
    Private Class FormKeyHelp
        Private _isamFile As ISAMFile
        Private _font As Font
        Private _icon As Icon
        Private frmKey1Help As New Form
        Private lblText As TextBox
        Private MinFrmH = 300, MinFrmW = 400
        Private MrgT = 20, MrgB = 20, MrgL = 20, MrgR = 20, MrgLn = 2

        Public Sub ShowDialog(ByVal IsamFile As ISAMFile, ByVal Font As System.Drawing.Font, ByVal inIcon As Icon)
            _isamFile = IsamFile
            _font = Font
            _icon = inIcon
            BldFormControls(Font)
            ' The dialog result is not used; the window is informational, and closing it in any
            ' way returns control.
            Dim r = frmKey1Help.ShowDialog()
        End Sub
        Private Sub BldFormControls(ByVal Font As Font)
            'set the icon for this form to the main forms icon
            If Not (_icon Is Nothing) Then frmKey1Help.Icon = _icon

            ' A read-only multi-line TextBox wraps the long help text within the window and lets
            ' the user select it but not change it.
            lblText = New TextBox
            With lblText
                .Parent = frmKey1Help
                .Font = Font
                .Multiline = True
                .ReadOnly = True
                .Location = New Point(MrgL, MrgT)
                .AutoSize = True
                .Dock = DockStyle.Fill 'take up the entire clientrectangle
                .Text = ""
                .Text &= "Use the Edit File Data screen to Add, Change, or Delete records. Initially the screen is in Change mode. Select Add mode by pressing the Add button."
                .Text &= " Then enter the key fields of the record you wish to add or change."
                .Text &= " Click the Find Key/Edit button. The data fields will appear."
                ' A multi-line TextBox needs CR LF to break lines, so each vbCrLf pair leaves a
                ' blank line between topics.
                .Text &= vbCrLf & vbCrLf
                .Text &= "In Change mode, you can also click the First, Next, Prev, Last or RRN buttons to navigate through the file sequentially or by key."
                .Text &= " Enter a relative record number and press the RRN button to retrieve a specific record."
                .Text &= vbCrLf & vbCrLf
                .Text &= "Boolean fields: Checked = True, Unchecked = False."
                .Text &= vbCrLf
                .Text &= "Note: True sorts before False."
                .Text &= vbCrLf & vbCrLf
                .Text &= "Byte fields: Enter the decimal value for the byte. Enter 0-255."
                .Text &= vbCrLf & vbCrLf
                .Text &= "Byte Array fields: Enter pairs of hex digits for each byte. For example 1AFE."
                .Text &= vbCrLf & vbCrLf
                .Text &= "Integer fields: Only a leading minus sign is allowed for negative numbers."
                .Text &= vbCrLf & vbCrLf
                .Text &= ""
                ' Puts the caret at the start with nothing selected, so the text does not appear
                ' highlighted when the window opens.
                .Select(0, 0) 'unselect any selected text
            End With
            frmKey1Help.Text = "Key Fields Help"
            'show some space to the right
            frmKey1Help.Width = 500
            ' The window size is fixed at 500 by 300; the MinFrmH and MinFrmW fields play no part
            ' here.
            frmKey1Help.Height = 300
        End Sub

    End Class


    ''' <summary>
    ''' Same structure as FormKeyHelp, with help text for the data-field screen: Accept, Delete in
    ''' Change mode, and how each field type is entered.
    ''' </summary>
    Private Class FormDataHelp
        Private _isamFile As ISAMFile
        Private _font As Font
        Private _icon As Icon
        Private frmData1Help As New Form
        Private lblText As TextBox
        Private MinFrmH = 300, MinFrmW = 400
        Private MrgT = 20, MrgB = 20, MrgL = 20, MrgR = 20, MrgLn = 2

        Public Sub ShowDialog(ByVal IsamFile As ISAMFile, ByVal Font As System.Drawing.Font, ByVal inIcon As Icon)
            _isamFile = IsamFile
            _font = Font
            _icon = inIcon
            BldFormControls(Font)
            ' The result is not used; the window only shows text and returns when closed.
            Dim r = frmData1Help.ShowDialog()
        End Sub
        Private Sub BldFormControls(ByVal Font As Font)
            'set the icon for this form to the main forms icon
            If Not (_icon Is Nothing) Then frmData1Help.Icon = _icon

            lblText = New TextBox
            With lblText
                .Parent = frmData1Help
                .Font = Font
                .Multiline = True
                .ReadOnly = True
                .Location = New Point(MrgL, MrgT)
                .AutoSize = True
                .Dock = DockStyle.Fill 'take up the entire clientrectangle
                .Text = ""
                .Text &= "Press the Accept button to enter your changes. If the screen is in Change mode, you can press the Delete button to delete the record. "
                .Text &= vbCrLf & vbCrLf
                .Text &= "Boolean fields: Checked = True, Unchecked = False."
                .Text &= vbCrLf
                .Text &= "Note: True sorts before False."
                .Text &= vbCrLf & vbCrLf
                .Text &= "Byte fields: Enter the decimal value for the byte. Enter 0-255."
                .Text &= vbCrLf & vbCrLf
                .Text &= "Byte Array fields: Enter pairs of hex digits for each byte. For example 1AFE."
                .Text &= vbCrLf & vbCrLf
                .Text &= "Integer fields: Only a leading minus sign is allowed for negative numbers."

                .Text &= vbCrLf & vbCrLf

                .Text &= ""
                .Select(0, 0) 'unselect any selected text
            End With
            frmData1Help.Text = "Data Fields Help"
            'show some space to the right
            frmData1Help.Width = 500
            frmData1Help.Height = 300
        End Sub

    End Class


    ''' <summary>
    ''' Same structure as FormKeyHelp, with help text for the list screen's starting record number,
    ''' record count and Refresh button.
    ''' </summary>
    Private Class FormListHelp
        Private _isamFile As ISAMFile
        Private _font As Font
        Private _icon As Icon
        Private frmList1Help As New Form
        Private lblText As TextBox
        Private MinFrmH = 300, MinFrmW = 400
        Private MrgT = 20, MrgB = 20, MrgL = 20, MrgR = 20, MrgLn = 2

        Public Sub ShowDialog(ByVal IsamFile As ISAMFile, ByVal Font As System.Drawing.Font, ByVal inIcon As Icon)
            _isamFile = IsamFile
            _font = Font
            _icon = inIcon
            BldFormControls(Font)
            Dim r = frmList1Help.ShowDialog()
        End Sub
        Private Sub BldFormControls(ByVal Font As Font)
            'set the icon for this form to the main forms icon
            If Not (_icon Is Nothing) Then frmList1Help.Icon = _icon

            lblText = New TextBox
            With lblText
                .Parent = frmList1Help
                .Font = Font
                .Multiline = True
                .ReadOnly = True
                .Location = New Point(MrgL, MrgT)
                .AutoSize = True
                .Dock = DockStyle.Fill 'take up the entire clientrectangle
                .Text = ""
                ' The starting record number is relative, with 0 meaning the first record. The
                ' text also notes that this field is hidden in Keyed mode.
                .Text &= "First Record Number (0=1st):  Enter the RRN of the first record to display. This field is not shown if Keyed mode is seleted. Enter 0 to start with the first record in the file, or enter the first RRN."
                .Text &= vbCrLf & vbCrLf
                .Text &= "Number of Records (0=All):  Enter the maximum number of records to display. Enter to show all records."
                .Text &= vbCrLf & vbCrLf
                .Text &= "Refresh Button:  Rerun the query using the specifed start and number fields."
                .Text &= vbCrLf & vbCrLf
                .Text &= "Note:  Double-click on a displayed row to edit the record."
                .Text &= vbCrLf & vbCrLf
                .Text &= ""
                .Select(0, 0) 'unselect any selected text
            End With
            frmList1Help.Text = "List Fields Help"
            'show some space to the right
            frmList1Help.Width = 500
            frmList1Help.Height = 300
        End Sub

    End Class


    ''' <summary>
    ''' Describes one data column. The type name and default value are kept as text, alongside
    ''' length, nullability and display caption.
    ''' </summary>
    Friend Structure DataColRec
        Friend ColumnName As String
        Friend DataTypeName As String
        Friend DefaultValue As String
        Friend MaxLength As Integer
        Friend AllowDBNull As Boolean
        Friend Caption As String
    End Structure

    ''' <summary>
    ''' Structure for defining all of the indexes for the ISAM file
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure IdxDesc
        ''' <summary>
        ''' Array of indexes for the ISAM file
        ''' </summary>
        ''' <remarks></remarks>
        Public Idx() As IdxRec
    End Structure

    Private Structure DataLockRec
        Dim Read As String
        Dim Write As String
    End Structure

    ''' <summary>
    ''' Specifies in advance that you will be adding or deleting records.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum EAD
        ''' <summary>
        ''' Used for adding new records
        ''' </summary>
        ''' <remarks></remarks>
        A

        ''' <summary>
        ''' Used for deleting records
        ''' </summary>
        ''' <remarks></remarks>
        D
    End Enum

End Class
