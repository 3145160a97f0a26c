' Builds and sizes the key-entry form used to find, browse and edit records of the ISAM file.
' BldFormControls first measures every key field of the current index to fix shared label and
' field columns, then creates controls from the top down by advancing a running Y position. It
' adds the mode and file name rows, a label and input per key field, the keyed and sequential
' navigation buttons, the RRN box, the list buttons and a message area. Key inputs are filled from
' _datavalue, so that row must be set before the form is built whenever the index has key fields.
' SetMode and InitKeyFields later refresh the mode label and blank the key inputs.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Data

Partial Public Class ISAMFile

    Partial Private Class FormKey
        Private _isamFile As ISAMFile          'ISAM file object
        Private _icon As Icon                  'Icon to place on forms
        Private _mode As String                'Mode of operation (Change/Add)
        Private _datavalue As DataRow          'Mirror ISAM file's datarow

        ''' <summary>
        ''' Holds a CheckBox for Boolean columns and a TextBox for the other types, so members are
        ''' reached late-bound. Entry k matches lblK(k) and key field k of the current index.
        ''' </summary>
        Private fldK() As Object         'Editable fields.  "Object" to accomodate CheckBox
        Private lblK() As Label          'Labels describing the fields

        Private lblMsg As Label          'Label for message/warning
        Private lblFileName As Label     'Filename: Label
        Private lblMode As Label         'Mode: Change/Add (Label)
        Private txtRRN As TextBox        'TextBox for entering RRN


        'Variables for columnizing fields -----------------------------------------
        Private LrgLblW As Integer        'Width of the widest key field label
        ''' <summary>
        ''' Only a running maximum, so BldFormControls zeroes it before measuring.
        ''' </summary>
        Private LrgFldW As Integer        'WIdth of the widest key field

        ' Spacing variables ------------------------------------------------------
        Private lblH As Integer           'Label height
        Private fldH As Integer           'Field height
        ''' <summary>
        ''' Reset to the label height for each key line, then raised to the field height if that is
        ''' taller.
        ''' </summary>
        Private LineH As Integer          'Maximum line height
        ''' <summary>
        ''' TtlW, KeyFW and BtnW are candidate right edges. The form takes the largest of them and
        ''' MinFrmW.
        ''' </summary>
        Private TtlW As Integer           'Max width of the window's title
        ''' <summary>
        ''' KeyFW and BtnW are only set when the index has key fields; otherwise they keep whatever
        ''' value they already hold.
        ''' </summary>
        Private KeyFW As Integer          'Max width of the key fields
        Private BtnW As Integer           'Max width of the buttons
        ''' <summary>
        ''' The key labels and key fields use these two fonts. The Font argument of BldFormControls
        ''' is used for the title rows, the buttons and the RRN box.
        ''' </summary>
        Private lblFont As Font           'Font for labels
        Private fldFont As Font           'Font for fields
        Private LblX As Integer           'X location for labels
        Private FldX As Integer           'X location for fields

        ''' <summary>
        ''' WithEvents lets handlers bind with Handles clauses. The keyed, sequential and List Keyed
        ''' buttons are only created when key fields exist, so otherwise they stay Nothing.
        ''' </summary>
        Private WithEvents btnGo As Button
        Private WithEvents btnFirstKey As Button
        Private WithEvents btnNextKey As Button
        Private WithEvents btnPrevKey As Button
        Private WithEvents btnLastKey As Button
        Private WithEvents btnFirstSeq As Button
        Private WithEvents btnNextSeq As Button
        Private WithEvents btnPrevSeq As Button
        Private WithEvents btnLastSeq As Button
        Private WithEvents btnRRN As Button
        Private WithEvents btnListKey As Button
        Private WithEvents btnListSeq As Button
        Private WithEvents btnAddMode As Button
        Private WithEvents btnHelp As Button


        Private Sub BldFormControls(ByVal Font As Font)
            Dim k As Integer         'Index to the filed being processed
            Dim L As Integer         'Working length
            Dim KeyCt As Integer     'number of key columns
            Dim FC As Integer        'Field column number
            Dim S As String          'Working String
            Dim y1 As Integer        'Current Y for forms
            Dim W As Integer         'Working Width
            Dim lx As Integer        'Working label X location
            Dim dp As New Point
            Dim w1 As Integer        'width of widget 1
            Dim wtn As String        ' Working type name

            ' Both values are maxima built up by the first loop, so they are cleared before
            ' measuring.
            LrgFldW = 0
            LrgLblW = 0
            y1 = MrgT

            ' With no index descriptions there are no key fields, and the form holds only the
            ' title rows, RRN, List Seq and the message area.
            If _isamFile.IndexDesc Is Nothing Then
                KeyCt = 0
            Else
                KeyCt = _isamFile.IndexDesc(_isamFile._OindexNum).IndexFld.Length
            End If

            frmKey1.Text = "Edit File Data"

            If Not _icon Is Nothing Then
                frmKey1.Icon = _icon
            End If

            ' The mode label starts empty but is sized for "Mode: CHANGE", so the Add button
            ' placed to its right leaves room for the text SetMode writes.
            BldLabel(lblMode, frmKey1, "", Font, New Point(MrgL, y1), False)
            SetControlSize(lblMode, "Mode: CHANGE", Font)
            BldButton(btnAddMode, frmKey1, "Add", Font, New Point(lblMode.Location.X + lblMode.Width + MrgBtn, y1))
            BldButton(btnHelp, frmKey1, "Help", Font, LocBtnRight(btnAddMode, 250))
            ' The right edge of the Help button plus the margin is the first candidate for the
            ' form width.
            TtlW = btnHelp.Location.X + btnHelp.Width + MrgR
            y1 += lblMode.Height + TtlMrg
            S = "File name: " & _isamFile._fileName
            BldLabel(lblFileName, frmKey1, S, Font, New Point(MrgL, y1), True)
            SetControlSize(lblFileName, S, Font)
            W = lblFileName.Location.X + lblFileName.Width + MrgR
            If W > TtlW Then TtlW = W
            y1 += lblFileName.Height + TtlMrg
            dp.X = MrgL
            dp.Y = y1

            If KeyCt > 0 Then
                'Create working arrays
                ReDim fldK(KeyCt - 1)
                ReDim lblK(KeyCt - 1)

                ' The first pass only measures. It finds the widest clamped label and the widest
                ' field so the second pass can lay out aligned columns.
                For k = 0 To KeyCt - 1
                    FC = _isamFile.IndexDesc(_isamFile._OIndexNum).IndexFld(k).ColNum
                    S = _isamFile.DataColDesc(FC).Caption & ": "
                    W = GetLabelWidth(S, lblFont)
                    If W > MaxLblW Then W = MaxLblW
                    If W > LrgLblW Then LrgLblW = W

                    ' A type not listed here leaves W at the label width just measured, and that
                    ' value then counts toward LrgFldW.
                    Select Case _isamFile.DataColDesc(FC).DataTypeName
                        Case tnBoolean
                            W = chkBoxW
                            If W > MaxFldW Then W = MaxFldW
                        Case tnByte : W = CalcWid(byteW, fldFont, MaxFldW)
                        ' Byte arrays are given two characters of width per byte of MaxLength.
                        Case tnByteArray : W = CalcWid(_isamFile.DataColDesc(FC).MaxLength * 2, fldFont, MaxFldW)
                        Case tnDateTime : W = CalcWid(dateW, fldFont, MaxFldW)
                        Case tnDecimal : W = CalcWid(decW, fldFont, MaxFldW)
                        Case tnInt16, tnShort : W = CalcWid(int16W, fldFont, MaxFldW)
                        Case tnInt32, tnInteger : W = CalcWid(int32W, fldFont, MaxFldW)
                        Case tnInt64, tnLong : W = CalcWid(int64W, fldFont, MaxFldW)
                        Case tnString : W = CalcWid(_isamFile.DataColDesc(FC).MaxLength, fldFont, MaxFldW)
                    End Select
                    If W > LrgFldW Then LrgFldW = W

                Next k

                LblX = MrgL
                ' Every field starts at the same X, one colon margin past the widest label.
                FldX = LblX + LrgLblW + MrgCln

                'Process the key fields
                For k = 0 To KeyCt - 1
                    FC = _isamFile.IndexDesc(_isamFile._OIndexNum).IndexFld(k).ColNum

                    lblK(k) = New Label
                    lblK(k).Parent = frmKey1
                    S = _isamFile.DataColDesc(FC).Caption & ": "
                    lblK(k).Text = S
                    W = GetLabelWidth(S, lblFont)
                    lblH = GetStringHeight("W", lblFont)
                    If W > MaxLblW Then W = MaxLblW
                    ' Labels are right-aligned against the field column. For example, with LrgLblW
                    ' 120 and a label 80 wide, lx is LblX + 40.
                    lx = LblX + (LrgLblW - W)

                    lblK(k).Location = New Point(lx, y1)
                    lblK(k).Size = New Point(W, lblH)
                    LineH = lblH                     'Initialize the line height
                    lblK(k).Font = lblFont

                    wtn = _isamFile.DataColDesc(FC).DataTypeName
                    If wtn = tnBoolean Then
                        BldCheckBox(fldK(k), 3, FldX, y1, fldH)
                        ' A DBNull value skips the assignment and leaves the control at its
                        ' default. With Option Strict Off, the Object value is converted at run
                        ' time to fit Checked or Text.
                        If Not _datavalue(FC).GetType().Name = tnDBNull Then fldK(k).Checked = _datavalue(FC)
                    ElseIf wtn = tnByte Then
                        BldTextBox(fldK(k), frmKey1, byteW, byteML, FldX, y1, MaxFldW, fldH, fldFont)
                        If Not _datavalue(FC).GetType().Name = tnDBNull Then fldK(k).Text = _datavalue(FC)
                    ElseIf wtn = tnByteArray Then
                        L = _isamFile.DataColDesc(FC).MaxLength * 2
                        BldTextBox(fldK(k), frmKey1, L, L, FldX, y1, MaxFldW, fldH, fldFont)
                        ' The stored bytes are shown as ASCII text.
                        If Not _datavalue(FC).GetType().Name = tnDBNull Then fldK(k).Text = System.Text.Encoding.ASCII.GetString(_datavalue(FC))
                    ElseIf wtn = tnDateTime Then
                        BldTextBox(fldK(k), frmKey1, dateW, dateML, FldX, y1, MaxFldW, fldH, fldFont)
                        If Not _datavalue(FC).GetType().Name = tnDBNull Then fldK(k).Text = _datavalue(FC).ToString()
                    ElseIf wtn = tnDecimal Then
                        BldTextBox(fldK(k), frmKey1, decW, decML, FldX, y1, MaxFldW, fldH, fldFont)
                        If Not _datavalue(FC).GetType().Name = tnDBNull Then fldK(k).Text = _datavalue(FC)
                    ElseIf wtn = tnInt16 OrElse wtn = tnShort Then
                        BldTextBox(fldK(k), frmKey1, int16W, int16ML, FldX, y1, MaxFldW, fldH, fldFont)
                        If Not _datavalue(FC).GetType().Name = tnDBNull Then fldK(k).Text = _datavalue(FC)
                    ElseIf wtn = tnInt32 OrElse wtn = tnInteger Then
                        BldTextBox(fldK(k), frmKey1, int32W, int32ML, FldX, y1, MaxFldW, fldH, fldFont)
                        If Not _datavalue(FC).GetType().Name = tnDBNull Then fldK(k).Text = _datavalue(FC)
                    ElseIf wtn = tnInt64 OrElse wtn = tnLong Then
                        BldTextBox(fldK(k), frmKey1, int64W, int64ML, FldX, y1, MaxFldW, fldH, fldFont)
                        If Not _datavalue(FC).GetType().Name = tnDBNull Then fldK(k).Text = _datavalue(FC)
                    ElseIf wtn = tnString Then
                        L = _isamFile.DataColDesc(FC).MaxLength
                        BldTextBox(fldK(k), frmKey1, L, L, FldX, y1, MaxFldW, fldH, fldFont)
                        If Not _datavalue(FC).GetType().Name = tnDBNull Then fldK(k).Text = _datavalue(FC)
                    End If
                    fldK(k).Parent = frmKey1

                    'Process Line height
                    If fldH > LineH Then LineH = fldH
                    ' Each key line advances Y by the taller of label and field plus the line
                    ' margin.
                    y1 += LineH + MrgLn
                Next k

                KeyFW = FldX + LrgFldW + MrgR  'Calculate the width of the widest key

                ' This adds a fixed 10 pixel gap between the key fields and the buttons.
                y1 += 10

            End If

            If KeyCt > 0 Then
                'Add the find and edit buttons
                BldButton(btnGo, frmKey1, "Find/Edit", Font, New Point(MrgL, y1))
                ' The keyed buttons are chained rightward from Find/Edit, each placed by
                ' LocBtnRight one button margin past the previous one.
                BldButton(btnFirstKey, frmKey1, "First Keyed", Font, LocBtnRight(btnGo, MrgBtn))
                BldButton(btnNextKey, frmKey1, "Next Keyed", Font, LocBtnRight(btnFirstKey, MrgBtn))
                BldButton(btnPrevKey, frmKey1, "Prev Keyed", Font, LocBtnRight(btnNextKey, MrgBtn))
                BldButton(btnLastKey, frmKey1, "Last Keyed", Font, LocBtnRight(btnPrevKey, MrgBtn))
                BtnW = btnLastKey.Location.X + btnLastKey.Width + MrgR

                y1 += btnGo.Height + MrgBtnV
                ' Each sequential button sits directly under its keyed counterpart, so the second
                ' row leaves the Find/Edit column empty.
                BldButton(btnFirstSeq, frmKey1, "First Seq", Font, LocBtnDown(btnFirstKey, MrgBtnV))
                BldButton(btnNextSeq, frmKey1, "Next Seq", Font, LocBtnDown(btnNextKey, MrgBtnV))
                BldButton(btnPrevSeq, frmKey1, "Prev Seq", Font, LocBtnDown(btnPrevKey, MrgBtnV))
                BldButton(btnLastSeq, frmKey1, "Last Seq", Font, LocBtnDown(btnLastKey, MrgBtnV))
                y1 += btnFirstSeq.Height + MrgBtnV
                ' With key fields, the RRN button lines up under First Keyed. Without them, dp
                ' still holds the left margin at the Y after the file name row.
                dp.X = btnFirstSeq.Location.X
                dp.Y = y1
            End If

            'Add the RRN button
            BldButton(btnRRN, frmKey1, "RRN", Font, dp)

            w1 = btnRRN.Location.X + btnRRN.Width + MrgBtn
            ' The RRN text box sits to the right of the RRN button and is sized for 12 characters
            ' using the form font, not fldFont.
            BldTextBox(txtRRN, frmKey1, 12, 12, w1, y1, MaxFldW, fldH, Font)

            y1 += btnRRN.Height + MrgBtnV
            dp.X = MrgL : dp.Y = y1

            'Add the list keyed and list seq buttons
            If KeyCt > 0 Then
                ' List Keyed takes the left margin, and List Seq below goes under the RRN button
                ' column on the same row.
                BldButton(btnListKey, frmKey1, "List Keyed", Font, New Point(MrgL, y1))
                dp.X = btnRRN.Location.X
                dp.Y = y1
            End If

            BldButton(btnListSeq, frmKey1, "List Seq", Font, New Point(btnRRN.Location.X, y1))
            y1 += btnRRN.Height + 20

            'add Message area
            BldLabel(lblMsg, frmKey1, "", Font, New Point(MrgL, y1), False)
            ' The message area is three font lines tall so that longer warnings can wrap.
            lblMsg.Height = 3 * Font.Height
            lblMsg.Text = ""
            y1 += lblMsg.Height

            ' The form width is the largest of the minimum and the three right edges. For example,
            ' with TtlW 420, KeyFW 380 and BtnW 510, the form is 510 wide unless MinFrmW is
            ' larger.
            frmKey1.Width = MinFrmW
            If frmKey1.Width < TtlW Then frmKey1.Width = TtlW
            If frmKey1.Width < KeyFW Then frmKey1.Width = KeyFW
            If frmKey1.Width < BtnW Then frmKey1.Width = BtnW
            ' The message label spans the final form width between the side margins.
            lblMsg.Width = frmKey1.Width - MrgL - MrgR

            ' The height follows the last control plus the bottom margin, but is never below
            ' MinFrmH.
            frmKey1.Height = y1 + MrgB
            If frmKey1.Height < MinFrmH Then frmKey1.Height = MinFrmH
        End Sub


        'Procedure to set the textbox field and to initialize the key
        '------------------------------------------------------------
        Private Sub SetMode()
            ' Shows the current _mode in the mode label. The comparison with "ADD" is
            ' case-sensitive.
            Dim sAddMode As Boolean
            If _mode = "ADD" Then
                sAddMode = True
            Else
                sAddMode = False
            End If
            ' The label shows _mode exactly as stored, so the caller controls its wording and
            ' case.
            lblMode.Text = "Mode: " & _mode
        End Sub

        'Procedure to initialize the key control
        '---------------------------------------
        Private Sub InitKeyFields()
            ' Blanks the Text of every key input. The loop is skipped when fldK was never
            ' dimensioned, which happens when the index has no key fields or the form has not been
            ' built yet.
            Dim FL As Integer       'Fied number
            If Not fldK Is Nothing Then
                For FL = LBound(fldK) To UBound(fldK)
                    fldK(FL).Text = ""
                Next FL
            End If
        End Sub
    End Class

End Class
