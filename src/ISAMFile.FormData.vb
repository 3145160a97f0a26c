Imports System.IO
Imports System.Data
Imports System.Drawing.Font
#If CONFIG <> "Framework1" Then
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ComponentModel
#End If
Partial Public Class ISAMFile

    Partial Private Class FormData

#Region "Private Variable Definitions"
        Private _isamfile As ISAMFile

        Private _font As Font         'Font to be used for form
        Private _icon As Icon         'Icon to be used for form
        Private _datavalue As DataRow
        ''' <summary>
        ''' Compared as exact upper-case strings. Any other value leaves Delete disabled and makes
        ''' Accept store nothing.
        ''' </summary>
        Private _mode As String       'Form mode: "ADD", "CHANGE"
        ''' <summary>
        ''' Typed Object so a slot can hold either a CheckBox or a TextBox. Members such as Checked
        ''' and Text are bound late, so Checked is valid only for Boolean columns.
        ''' </summary>
        Private fldD() As Object
        Private btnMore() As Button
        Private btnMoreWrk As Button
        Private lblD() As Label

        'The form and its buttons are handled WithEvents. Fields do not
        'require events, and therefore do not need to be explicitly
        'declared (only their corresponding labels).
        Private WithEvents frmData1 As Form
        Private WithEvents btnAccept As Button
        Private WithEvents btnDelete As Button
        Private WithEvents btnHelp As Button
        Private lblMsg As Label
#End Region

        ''' <summary>
        ''' Builds labels, fields, "..." buttons, the Accept/Help/Delete buttons and the message
        ''' area, then sizes the form. It needs _isamfile, _font and _mode set first. The Font
        ''' argument is used for the buttons and messages, and _font for labels and fields.
        ''' </summary>
        Private Sub BldFormControls(ByVal Font As Drawing.Font)
            'modifies: instance variables
            'effects:  Dynamically builds all of the controls for the form.
            '          Working from a template designed in the forms designer,
            '          builds a set of controls, customized for the number of fields,
            '          labels, font, and captions.
            Dim buttonAreaY As Integer  'space taken up by buttons
            Dim fLeftMargin As Integer  'margins on left and right side of screen
            Dim fRightMargin As Integer
            Dim fBottomMargin As Integer 'margin on bottom of screen
            Dim fVSpace As Integer      'vertical space between controls
            Dim fHSpace As Integer      'horizontal space between label and field
            Dim fChckBoxWid As Integer  'minimum checkbox width
            Dim fMinFormWid As Integer  'minumum form width
            Dim fButtonWid As Integer   'width of button
            Dim fMaxFldWid As Integer   'maximum width of a data field
            Dim fMaxTxtWid As Integer   'maximum width of a label
            Dim fMinFormHt As Integer   'minimum form height
            Dim fMaxFormWid As Integer  'maximum width of form
            Dim xWork As Integer
            Dim i As Integer            'loop var
            Dim w As Integer            'right edge of the widest field
            ' Set by reference by BldCheckBox and BldTextBox.
            Dim ctlHt As Integer        'height returned by the control builders

            buttonAreaY = 20
            fBottomMargin = 20
            fLeftMargin = 20
            fRightMargin = 20
            fVSpace = 2          'Vertical space between controls
            fHSpace = 10         'Horizontal space between label and field

            fChckBoxWid = 17
            fButtonWid = 70
            fMaxFldWid = 800
            fMaxTxtWid = 500     'max width of a label
            fMinFormHt = 300
            fMaxFormWid = 400

#Region "Create Form Background"
            frmData1 = New Form ' Create form object.

            'VB.NET has a limitation where a message of WM_SETFONT is sent to
            'repaint the form each time a control is added to a form. The
            'long-term solution is to upgrade to WPF. As a short-term
            'work-around, the following code works around the problem.
            Dim formFontW As Font = _font     'workaround for setting font
            Dim ctlFontW As Font = _font      'workaround for setting font
#End Region

            If Not (_icon Is Nothing) Then Me.frmData1.Icon = _icon

#Region "Add Field Labels and Fields to Form and Calculate Field Position"

            'Build fields and associated labels. Fix up lable width if necessary
            '(if label is too long for the labels, truncate it). Fix up field
            'width if necessary (whether fixed width or variable width).
            'Figure out the height and width of the form based on the sizes of
            'fields/labels and form msgs.

            'Find the maximum width of fields and labels and calculate the 
            'total height. Build fields and labels.
            Dim fieldCount As Integer = Me._isamfile.DataColDesc.Length
            Dim lblMaxWid, fldMaxWid As Integer 'actual width of widest field and label
            Dim fldMinLft As Integer    'leftmost pos. for fields or labels
            Dim fldLft As Integer   'leftmost pos. for fields or labels
            ' Holds a character count, not pixels. It is passed as both the display width and the
            ' input length.
            Dim fldBtnWid As Integer 'fixed width of button on BLOB
            Dim fldTop, fldHt As Integer
            lblMaxWid = 0
            fldMaxWid = 0
            fldTop = buttonAreaY
            ' With zero columns these arrays are empty, and both loops are skipped.
            ReDim fldD(fieldCount - 1)
            ReDim lblD(fieldCount - 1)

            ' This first pass only measures. The widest label and field must be known before any
            ' control is placed, so that all fields share one left edge.
            For i = 0 To fieldCount - 1
                'Get the lengths of the labels and fields. Adjust the max widths if
                'necessary.
                Dim fldW As Integer ' Length in pixels of field.
                Dim lblW As Integer ' Length in pixels of label.
                ' Must match lblText in the second pass. Otherwise the right-aligned labels would
                ' not end at the field column.
                Dim labelStr As String = Me._isamfile.DataColDesc(i).Caption + ": "
                lblW = GetLabelWidth(labelStr, formFontW)
                If lblW > fMaxTxtWid Then lblW = fMaxTxtWid
                If lblW > lblMaxWid Then lblMaxWid = lblW
                Select Case Me._isamfile.DataColDesc(i).DataTypeName
                    Case tnBoolean
                        fldW = fButtonWid  'fldw is width of field
                        If fldW > fMaxFldWid Then fldW = fMaxFldWid
                    Case tnByte
                        fldW = CalcWid(byteW, ctlFontW, fMaxFldWid) 'range 0-255 = 3 digits
                    Case tnByteArray
                        ' Two hex digits per byte, so MaxLength 16 is measured as 32 characters.
                        fldW = CalcWid(Me._isamfile.DataColDesc(i).MaxLength * 2, ctlFontW, fMaxFldWid)  'two hex digits per byte
                        ' When the width reaches fMaxFldWid, the field gets a "..." button in the
                        ' second pass. Its width is added here so the form is wide enough for it.
                        If fldW >= fMaxFldWid Then
                            fldW += CalcBtnMoreWid(ctlFontW)
                        End If
                    Case tnDateTime
                        fldW = CalcWid(dateW, ctlFontW, fMaxFldWid)
                    Case tnDecimal
                        fldW = CalcWid(decW, ctlFontW, fMaxFldWid) 'default length for now.
                    Case tnInt16, tnShort
                        fldW = CalcWid(int16W, ctlFontW, fMaxFldWid) 'range = 65535 = 5 digits
                    Case tnInt32, tnInteger
                        fldW = CalcWid(int32W, ctlFontW, fMaxFldWid) 'range = 2147483647 = ten digits
                        'Note: 999999999 is the widest 9-digit number.
                    Case tnInt64, tnLong 'either could be trapped by tnInt64, but they are separate 
                        'cases to assist future UDTs
                        'range = +/-9,223,372,036,854,775,807 = 19 digits
                        'Deal with 12 digits for now
                        fldW = CalcWid(int64W, ctlFontW, fMaxFldWid)
                    Case tnString
                        fldW = CalcWid(Me._isamfile.DataColDesc(i).MaxLength, ctlFontW, fMaxFldWid)  'default length for now.
                        If fldW >= fMaxFldWid Then
                            fldW += CalcBtnMoreWid(ctlFontW)
                        End If
                End Select
                If fldW > fldMaxWid Then fldMaxWid = fldW
            Next

            'Figure out the min horizontal pos. of labels and fields.
            'Figure out the left edge for fields and labels, and the top.
            fldMinLft = fLeftMargin
            ' Fields start after the widest label. For example, a widest label of 120 gives 20 +
            ' 120 + 10 = 150.
            fldLft = fldMinLft + lblMaxWid + fHSpace
            Dim yY As Integer = fldTop
            ReDim btnMore(fieldCount - 1)
            For i = 0 To fieldCount - 1
                'Create labels
                lblD(i) = New Label
                lblD(i).Parent = frmData1
                lblD(i).Font = formFontW
                Dim lblText As String = Me._isamfile.DataColDesc(i).Caption + ": "
                lblD(i).Text = lblText
                Dim wd As Integer = GetLabelWidth(lblText, formFontW)
                ' Every row uses the height of "W" in the form font as its line height.
                Dim ht As Integer = GetStringHeight("W", formFontW)
                If wd > fMaxTxtWid Then wd = fMaxTxtWid
                ' Labels are right-aligned to the field column. With lblMaxWid 120 and wd 80, the
                ' label starts at 60 and ends at 140, 10 px before the fields.
                Dim lblX As Integer = fldMinLft + (lblMaxWid - wd)
                lblD(i).Location = New Point(lblX, yY)
                lblD(i).Size = New Point(wd, ht)
                fldHt = ht  ' size of field depends in part on the line height of the font.
                'Add fields (with BLOB buttons) to form
                Select Case Me._isamfile.DataColDesc(i).DataTypeName
                    Case tnBoolean
                        BldCheckBox(fldD(i), 3, fldLft, yY, ctlHt)
                    Case tnByte
                        BldTextBox(fldD(i), frmData1, byteW, byteML, fldLft, yY, fMaxFldWid, ctlHt, ctlFontW)
                    Case tnByteArray
                        fldBtnWid = Me._isamfile.DataColDesc(i).MaxLength * 2
                        BldTextBox(fldD(i), frmData1, fldBtnWid, fldBtnWid, fldLft, yY, fMaxFldWid, ctlHt, ctlFontW)
                        ' Uses the width the text box actually got, not the measured width, to
                        ' decide on the "..." button.
                        If fldD(i).Width >= fMaxFldWid Then
                            BldMoreBtn(i, fldD(i), frmData1, ctlFontW)
                        End If
                    Case tnDateTime
                        BldTextBox(fldD(i), frmData1, dateW, dateML, fldLft, yY, fMaxFldWid, ctlHt, ctlFontW)
                    Case tnDecimal
                        BldTextBox(fldD(i), frmData1, decW, decML, fldLft, yY, fMaxFldWid, ctlHt, ctlFontW)
                    Case tnInt16, tnShort
                        BldTextBox(fldD(i), frmData1, int16W, int16ML, fldLft, yY, fMaxFldWid, ctlHt, ctlFontW)
                    Case tnInt32, tnInteger
                        BldTextBox(fldD(i), frmData1, int32W, int32ML, fldLft, yY, fMaxFldWid, ctlHt, ctlFontW)
                    Case tnInt64, tnLong
                        BldTextBox(fldD(i), frmData1, int64W, int64ML, fldLft, yY, fMaxFldWid, ctlHt, ctlFontW)
                    Case tnString
                        fldBtnWid = Me._isamfile.DataColDesc(i).MaxLength
                        BldTextBox(fldD(i), frmData1, fldBtnWid, fldBtnWid, fldLft, yY, fMaxFldWid, ctlHt, ctlFontW)
                        If fldD(i).Width >= fMaxFldWid Then
                            BldMoreBtn(i, fldD(i), frmData1, ctlFontW)
                        End If
                End Select

                'Inherit parent's font.
                fldD(i).Parent = frmData1

                ' Depends only on the maximum widths, so every pass gives the same value. With no
                ' columns w stays 0, and the width comes from the other limits.
                w = fldLft + fldMaxWid + fRightMargin

                'Use the height of the control if it is taller than the line.
                If ctlHt > fldHt Then fldHt = ctlHt

                ' Each row advances by the taller of the line and the control, plus 2 px.
                yY = yY + (fldHt + fVSpace)
            Next

            'Create a button area for OK/Cancel and Delete buttons. Buttons can be
            'used to navigate from record to record.
            yY = yY + 20
            BldButton(btnAccept, frmData1, "Accept", Font, New Point(fLeftMargin, yY))
            BldButton(btnHelp, frmData1, "Help", Font, LocBtnRight(btnAccept, 150))
            BldButton(btnDelete, frmData1, "Delete", Font, LocBtnRight(btnHelp, 150))

            'Delete not available when adding a record.
            If _mode = "CHANGE" Then
                btnDelete.Enabled = True
            Else
                btnDelete.Enabled = False
            End If

            'Calculate space needed for buttons on a single line
            xWork = btnDelete.Location.X + btnDelete.Width + fRightMargin

            'Increment yY by the maximum button size
            yY = yY + (btnAccept.Height + 20)

            'Create a one-line message area at the bottom of the form to display
            'error messages.
            BldLabel(lblMsg, frmData1, "", Font, New Point(fLeftMargin, yY), False)
            ' The message area is three lines of the button font high.
            lblMsg.Height = 3 * Font.Height
            lblMsg.Text = ""
            yY = yY + (lblMsg.Height + 5) 'add in height of message area

            'Need to figure out form width
            '1) Set frmData width to maximum allowable width
            '2) Increase to be at least the minimum width
            '3) Increase to width of the buttons
            '4) Increase to accomodate widest field and lable
            frmData1.Width = fMaxFormWid  'start at maximum width allowed

            'Expand form width  if width is too narrow. The width is too narrow
            'if it is less than the specified minimum with.
            If frmData1.Width < fMinFormWid Then frmData1.Width = fMinFormWid

            'Make room for the widest field + label
            If frmData1.Width < w Then frmData1.Width = w

            'Next, expand form width if button width exceeds form width
            If frmData1.Width < xWork Then frmData1.Width = xWork

            'Resize the msg width to match the form width as this is easier to read.
            lblMsg.Width = frmData1.Width - fLeftMargin - fRightMargin

            'Set the total form height.
            frmData1.Height = yY + fBottomMargin

            'Expand form height if too small
            If frmData1.Height < fMinFormHt Then frmData1.Height = fMinFormHt
#End Region
        End Sub

        '----------------------------------------------------------------------------
        'Section: Event handlers. Define as PRIVATE so they will never be directly
        'referenced from outside.
        Private Sub btnAccept_Click _
            (ByVal sender As Object, ByVal e As EventArgs) _
            Handles btnAccept.Click

            Dim s As String ' Temp variable for error messages.
            Dim i As Integer
            Dim intVal As Integer 'temp integer used to convert bytes
            Dim sHex As String ' Result of the hex digit check.

            lblMsg.Text = "" ' Reset error message.

            'Get the value of each field.
            For i = LBound(fldD) To UBound(fldD)
                Select Case Me._isamfile.DataColDesc(i).DataTypeName
                    Case tnBoolean
                        ' A checkbox has no empty state, so a Boolean column never gets DBNull
                        ' from this form.
                        _datavalue.Item(i) = fldD(i).Checked
                    Case Else
                        ' Only non-string text is trimmed. A string column holding just spaces is
                        ' therefore stored as spaces, not as DBNull.
                        If Me._isamfile.DataColDesc(i).DataTypeName <> tnString Then
                            fldD(i).Text = Trim(fldD(i).Text)
                        End If
                        'Wording of error message implies that empty strings map to DBNull
                        If fldD(i).Text = "" Then
                            'Throw error if field is not nullable
                            If Not Me._isamfile.DataColDesc(i).AllowDBNull Then
                                fldD(i).Focus()
                                lblMsg.Text = s + "Value cannot be null."
                                Exit Sub
                            Else
                                _datavalue.Item(i) = DBNull.Value
                            End If
                        Else
                            'Not a null value - must convert datatypes to stored datatype.
                            Select Case Me._isamfile.DataColDesc(i).DataTypeName
                                Case tnByte
                                    fldD(i).Text = Trim(fldD(i).Text)
                                    lblMsg.Text = ValToInt(intVal, fldD(i).Text)
                                    If lblMsg.Text <> "" Then
                                        'ValToInt will modify the message for error
                                        'text to the user.
                                        lblMsg.Text = "Value must be a valid " _
                                            & " number in the range 0-255."
                                        fldD(i).Focus()
                                        Exit Sub
                                    Else
                                        ' ValToInt only checks that the text is a whole number.
                                        ' The byte range is checked here, so "300" converts but is
                                        ' rejected.
                                        If intVal < 0 Or intVal > 255 Then
                                            lblMsg.Text = "Value must be a valid " _
                                                & " number in the range 0-255."
                                            fldD(i).Focus()
                                            Exit Sub
                                        Else
                                            _datavalue.Item(i) = intVal
                                        End If
                                    End If
                                Case tnDecimal
                                    fldD(i).Text = Trim(fldD(i).Text)
                                    Try
                                        ' The DataRow item converts the text to the column's type
                                        ' and throws if it cannot. The catch turns that into the
                                        ' user message.
                                        _datavalue.Item(i) = fldD(i).Text
                                    Catch ex As Exception
                                        fldD(i).Focus()
                                        lblMsg.Text = "Value must be a valid decimal number."
                                        Exit Sub
                                    End Try
                                Case tnByteArray
                                    fldD(i).Text = Trim(fldD(i).Text)
                                    sHex = CheckHexDigits(fldD(i).Text)
                                    If sHex <> "" Then
                                        fldD(i).Focus()
                                        lblMsg.Text = s + "Value must be hex digit pairs (0-9, A-F)."
                                        Exit Sub
                                    ElseIf fldD(i).Text.Length > Me._isamfile.DataColDesc(i).MaxLength * 2 Then
                                        fldD(i).Focus()
                                        lblMsg.Text = "Value cannot be longer than " & CStr(Me._isamfile.DataColDesc(i).MaxLength) & " bytes."
                                        'Continue since GUI will not allow user to input more than max chars in
                                        'a field, and FAT16 file system and ODBC DBs will round the DB length up
                                        'to the nearest power of 2 (by implication, using an ODBC DB as a source
                                        'table may cause an RTE).
                                    End If
                                    _datavalue.Item(i) = StrToHex(fldD(i).Text)
                                Case tnDateTime
                                    fldD(i).Text = Trim(fldD(i).Text)
                                    Try
                                        _datavalue.Item(i) = fldD(i).Text
                                    Catch ex As Exception
                                        fldD(i).Focus()
                                        lblMsg.Text = "Value must be a valid date/time."
                                        Exit Sub
                                    End Try
                                Case tnString
                                    If fldD(i).Text.Length > Me._isamfile.DataColDesc(i).MaxLength Then
                                        fldD(i).Focus()
                                        lblMsg.Text = "Value cannot be longer than " & CStr(Me._isamfile.DataColDesc(i).MaxLength) & " characters."
                                        'Continue since GUI will not allow user to input more
                                        'than max chars in
                                    End If
                                    _datavalue.Item(i) = fldD(i).Text
                                Case Else
                                    fldD(i).Text = Trim(fldD(i).Text)
                                    ' The remaining types are the integer types. ValToInt writes
                                    ' the converted value straight into the row item and returns
                                    ' error text, which is empty on success. The row item throws
                                    ' for a number outside the column's range.
                                    Try
                                        lblMsg.Text = ValToInt(_datavalue.Item(i), fldD(i).Text)
                                    Catch ex As Exception
                                        lblMsg.Text = "Value is out of range for this field."
                                    End Try
                                    If lblMsg.Text <> "" Then
                                        'ValToInt will modify the message for error
                                        'text to the user.
                                        fldD(i).Focus()
                                        Exit Sub
                                    End If
                            End Select
                        End If
                End Select
            Next

            'Accept or add the form based on mode.
            Select Case _mode
                Case "ADD"
                    Me._isamfile.Add(_datavalue)
                    If Not Me._isamfile.Status.OK Then
                        lblMsg.Text = "Error: " & Me._isamfile.Status.ErrStr
                    Else
                        lblMsg.Text = "Record added."
                    End If

                Case "CHANGE"
                    'Modify the associated record.
                    Me._isamfile.ReWrite(_datavalue)
                    If Not Me._isamfile.Status.OK Then
                        lblMsg.Text = "Error: " & Me._isamfile.Status.ErrStr
                    Else
                        ' Setting DialogResult ends a form shown with ShowDialog.
                        Me.frmData1.DialogResult = System.Windows.Forms.DialogResult.OK
                    End If
            End Select


        End Sub

        Private Sub btnDelete_Click _
            (ByVal sender As Object, ByVal e As EventArgs) _
            Handles btnDelete.Click

            ' Clears any earlier error so a successful delete shows no stale message.
            lblMsg.Text = ""
            Me._isamfile.Delete()
            If Not Me._isamfile.Status.OK Then
                lblMsg.Text = "Error: " & Me._isamfile.Status.ErrStr
            Else
                Me.frmData1.DialogResult = System.Windows.Forms.DialogResult.OK
            End If
        End Sub

        Private Sub btnHelp_Click _
            (ByVal sender As Object, ByVal e As EventArgs) _
            Handles btnHelp.Click

            Dim help As New FormDataHelp()
            help.ShowDialog(Me._isamfile, Me._font, Me._icon)

        End Sub

        Private Sub Form1Closing _
                (ByVal sender As Object, ByVal e As FormClosingEventArgs) _
                Handles frmData1.FormClosing
            ' Release runs on every way of closing: Accept, Delete or the close box.
            Me._isamfile.Release()
        End Sub
        ''' <summary>
        ''' Adds a "..." button just right of a one-row field, with the field's height. Slots of
        ''' btnMore for fields without this button stay Nothing.
        ''' </summary>
        Private Sub BldMoreBtn(ByVal fldNum As Integer, ByRef iFld As TextBox, _
                                   ByVal iParent As Object, ByVal fldFont As Font)
            Dim fLib As Drawing.Point
            Dim x, y As Integer

            'Position each button to the right of a one-row field.
            fLib = iFld.Location
            x = fLib.X + iFld.Width + 10
            y = fLib.Y
            ' btnMoreWrk is reused for every button. Only btnMore keeps a reference to each one.
            btnMoreWrk = New Button
            btnMoreWrk.Parent = iParent
            btnMoreWrk.Location = New Point(x, y)
            btnMoreWrk.Size = New Size(CInt(GetStringWidth("...", fldFont) + 10), _
                iFld.Height)
            btnMoreWrk.Font = fldFont
            btnMoreWrk.Text = "..."
            btnMoreWrk.Name = "More" & ZeroFill(fldNum, 5)
            AddHandler btnMoreWrk.Click, AddressOf BtnMore_Click
            btnMore(fldNum) = btnMoreWrk
        End Sub

    End Class

End Class
