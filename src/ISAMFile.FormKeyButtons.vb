' Handles the key-entry dialog's buttons and sets up the data-entry dialog for an ISAM file. The
' key form's fields (fldK) line up with the columns of the current index (_OindexNum). Its
' handlers either read those fields into a new row and look the record up, or fetch a row by key
' order, by the Seq calls or by relative record number and copy its key columns back into the
' fields. A found or blank row goes to FormData.ShowDialog, which loads each column into its
' editor control and shows the editing window modally. Each fetch reports through
' _isamFile.Status, which every handler checks right after the call and before using the row.
Partial Public Class ISAMFile

#Region "Sequential Access Support"

#Region "Form Data Entry"

    '================================================
    Partial Private Class FormKey
        ''' <summary>
        ''' Font handed on to every dialog opened from this form (data, list and help), so they all
        ''' share one look.
        ''' </summary>
        Private _font As Font

#Region "KeyEntry Form Code"
        '================================================
        '   KeyEntry Form 
        '================================================
        '================================================
        '   Button Events
        '================================================
        Private Sub btnGo_Click(ByVal sender As Object, _
                                ByVal e As System.EventArgs) _
                                Handles btnGo.Click
            Dim Msg As String
            Dim HexMsg As String
            Dim IntErr As Int32

            ' Builds a fresh row and fills only the key columns of the current index, validating
            ' each field by its column's data type; the first bad field gets focus and a message,
            ' and the handler ends without any lookup.
            _datavalue = _isamFile.NewRow()
            Dim i, colnum As Int32
            ' Index field i maps to data column colnum through
            ' IndexDesc(_OindexNum).IndexFld(i).ColNum, so fldK must hold one control per index
            ' field in the same order.
            For i = LBound(fldK) To UBound(fldK)        'Set key field values
                colnum = _isamFile.IndexDesc(_isamFile._OindexNum _
                                            ).IndexFld(i).ColNum
                Select Case _isamFile.DataColDesc(colnum).DataTypeName
                    Case tnBoolean
                        ' Boolean keys come from a check box state, so they can never be empty and
                        ' skip the null test below.
                        _datavalue(colnum) = fldK(i).Checked
                    Case Else
                        If _isamFile.DataColDesc(colnum _
                        ).DataTypeName <> tnString Then
                            ' Non-string text is trimmed in place so stray spaces neither break
                            ' parsing nor count as a value, e.g. " 12 " becomes "12"; string keys
                            ' keep their spaces as real key characters.
                            fldK(i).Text = Trim(fldK(i).Text)
                        End If
                        ' Empty text becomes DBNull only when the column allows nulls; otherwise
                        ' the lookup is refused.
                        If fldK(i).Text = "" Then               'Field empty
                            If _isamFile.DataColDesc(colnum _
                            ).AllowDBNull = False Then
                                fldK(i).Focus()
                                lblMsg.Text = Msg _
                                    & "Value cannot be null."
                                Exit Sub
                            Else
                                _datavalue(colnum) = DBNull.Value
                            End If
                        Else                                    'Field not empty
                            Select Case _isamFile.DataColDesc(colnum _
                                                  ).DataTypeName
                                Case tnByte      'Single byte
                                    ' A non-empty return from ValToInt is treated as a parse
                                    ' failure; the parsed number lands in IntErr, which is
                                    ' range-checked next.
                                    lblMsg.Text = ValToInt(IntErr, fldK(i).Text)
                                    If lblMsg.Text <> "" Then
                                        lblMsg.Text = "Value must be a valid " & _
                                                        "number in the range 0-255."
                                        fldK(i).Focus()
                                        Exit Sub
                                    End If
                                    ' A value that parses but falls outside a byte is rejected
                                    ' here, e.g. "300" fails while "255" is stored.
                                    If IntErr < 0 Or IntErr > 255 Then
                                        lblMsg.Text = "Value must be a valid " & _
                                                        "number in the range 0-255."
                                        fldK(i).Focus()
                                        Exit Sub
                                    End If
                                    _datavalue(colnum) = IntErr
                                Case tnDecimal   'Decimal
                                    Try
                                        ' Assigning the text to the DataRow lets the column's own
                                        ' type conversion parse it; a value it cannot convert
                                        ' throws and lands in the Catch.
                                        _datavalue(colnum) = fldK(i).Text
                                    Catch ex As Exception
                                        fldK(i).Focus()
                                        lblMsg.Text = "Value must be a valid" & _
                                                            " decimal number."
                                        Exit Sub
                                    End Try
                                Case tnByteArray
                                    ' CheckHexDigits returns a non-empty message when the text is
                                    ' not hex digit pairs, so StrToHex only ever receives text
                                    ' that passed this check.
                                    HexMsg = CheckHexDigits(fldK(i).Text)
                                    If HexMsg <> "" Then
                                        fldK(i).Focus()
                                        lblMsg.Text = Msg & _
                                            "Value must be hex digit pairs" & _
                                              " (0-9, A-F)."
                                        Exit Sub
                                    End If
                                    _datavalue(colnum) = StrToHex(fldK(i).Text)
                                Case tnDateTime 'Date/Time
                                    Try
                                        ' Parsed by the row's column conversion in the same way as
                                        ' the decimal case above.
                                        _datavalue(colnum) = fldK(i).Text
                                    Catch ex As Exception
                                        lblMsg.Text = Msg & _
                                            "Value must be a valid date/time" & _
                                              " (mm/dd/yy hh:mm:ss)."
                                        Exit Sub
                                    End Try
                                Case tnString   'String
                                    _datavalue(colnum) = fldK(i).Text
                                Case Else           'All others
                                    ' For the remaining types ValToInt writes straight into the
                                    ' row's column, and whatever message it returns is shown
                                    ' unchanged.
                                    lblMsg.Text = _
                                        ValToInt(_datavalue(colnum), fldK(i).Text)
                                    If lblMsg.Text <> "" Then
                                        fldK(i).Focus()
                                        Exit Sub
                                    End If
                            End Select
                        End If
                End Select
            Next i

            ' This lookup and the second GetRRN call are the only ones here that pass
            ' ISAMRecLock.Open; all browsing buttons pass ISAMRecLock.No.
            _isamFile.GetKey(_datavalue, ISAMRecLock.Open)

            ' NotFound is tested before OK so a missing key gets its own message instead of the
            ' generic error text.
            If _isamFile.Status.NotFound Then
                lblMsg.Text = "Record not found."
                Return
            End If
            If Not _isamFile.Status.OK Then
                lblMsg.Text = "Error: " & _isamFile.Status.ErrStr
                Return
            End If

            ' _datavalue, the row handed to GetKey, goes to the data form together with the
            ' current mode.
            Dim dataform As New FormData()
            dataform.ShowDialog(_isamFile, _datavalue, _font, _icon, _mode)
        End Sub

        Private Sub btnAddMode_Click(ByVal sender As Object, _
                                     ByVal e As System.EventArgs) _
                                     Handles btnAddMode.Click
            ' The mode is ADD only while the modal data form is open; because ShowDialog blocks,
            ' the CHANGE reset below runs after that form closes.
            _mode = "ADD"
            SetMode()

            ' Key fields are cleared and a blank row is made so the data form starts empty for a
            ' new record.
            InitKeyFields()
            _datavalue = _isamFile.NewRow()

            Dim dataform As New FormData()
            dataform.ShowDialog(_isamFile, _datavalue, _font, _icon, _mode)

            _mode = "CHANGE"
            SetMode()
        End Sub

        'Key Retrieval
        '================================================
        Private Sub btnFirstKey_Click(ByVal sender As Object, _
                                      ByVal e As System.EventArgs) _
                                      Handles btnFirstKey.Click
            ' Key browsing fetches into a new row without a lock and copies its key columns into
            ' the key fields; on error the fields keep their previous values, and the user presses
            ' Go to open the record.
            lblMsg.Text = ""
            Dim DVal As DataRow = _isamFile.NewRow
            _isamFile.GetFirstKey(DVal, ISAMRecLock.No)

            If Not _isamFile.Status.OK Then
                lblMsg.Text = "Error: " & _isamFile.Status.ErrStr
                Return
            End If
            FillKeyValues(DVal)
        End Sub
        ''' <summary>
        ''' Same pattern as the first-key button, moving to the next key.
        ''' </summary>
        Private Sub btnNextKey_Click(ByVal sender As Object, _
                                     ByVal e As System.EventArgs) _
                                     Handles btnNextKey.Click
            lblMsg.Text = ""
            Dim DVal As DataRow = _isamFile.NewRow
            _isamFile.GetNextKey(DVal, ISAMRecLock.No)

            If Not _isamFile.Status.OK Then
                lblMsg.Text = "Error: " & _isamFile.Status.ErrStr
                Return
            End If
            FillKeyValues(DVal)
        End Sub
        ''' <summary>
        ''' Same pattern, moving to the previous key.
        ''' </summary>
        Private Sub btnPrevKey_Click(ByVal sender As Object, _
                                     ByVal e As System.EventArgs) _
                                     Handles btnPrevKey.Click
            lblMsg.Text = ""
            Dim DVal As DataRow = _isamFile.NewRow
            _isamFile.GetPrevKey(DVal, ISAMRecLock.No)

            If Not _isamFile.Status.OK Then
                lblMsg.Text = "Error: " & _isamFile.Status.ErrStr
                Return
            End If
            FillKeyValues(DVal)
        End Sub
        ''' <summary>
        ''' Same pattern, jumping to the last key.
        ''' </summary>
        Private Sub btnLastKey_Click(ByVal sender As Object, _
                                     ByVal e As System.EventArgs) _
                                     Handles btnLastKey.Click
            lblMsg.Text = ""
            Dim DVal As DataRow = _isamFile.NewRow
            _isamFile.GetLastKey(DVal, ISAMRecLock.No)

            If Not _isamFile.Status.OK Then
                lblMsg.Text = "Error: " & _isamFile.Status.ErrStr
                Return
            End If
            FillKeyValues(DVal)
        End Sub

        'Seq Retrieval
        '================================================
        Private Sub btnFirstSeq_Click(ByVal sender As Object, _
                                      ByVal e As System.EventArgs) _
                                      Handles btnFirstSeq.Click
            ' Same pattern as key browsing, but through the GetxxxSeq calls instead of the key
            ' calls.
            lblMsg.Text = ""
            Dim DVal As DataRow = _isamFile.NewRow
            _isamFile.GetFirstSeq(DVal, ISAMRecLock.No)

            If Not _isamFile.Status.OK Then
                lblMsg.Text = "Error: " & _isamFile.Status.ErrStr
                Return
            End If
            FillKeyValues(DVal)
        End Sub
        Private Sub btnNextSeq_Click(ByVal sender As Object, _
                                     ByVal e As System.EventArgs) _
                                     Handles btnNextSeq.Click
            lblMsg.Text = ""
            Dim DVal As DataRow = _isamFile.NewRow
            _isamFile.GetNextSeq(DVal, ISAMRecLock.No)

            If Not _isamFile.Status.OK Then
                lblMsg.Text = "Error: " & _isamFile.Status.ErrStr
                Return
            End If
            FillKeyValues(DVal)
        End Sub
        Private Sub btnPrevSeq_Click(ByVal sender As Object, _
                                     ByVal e As System.EventArgs) _
                                     Handles btnPrevSeq.Click
            lblMsg.Text = ""
            Dim DVal As DataRow = _isamFile.NewRow
            _isamFile.GetPrevSeq(DVal, ISAMRecLock.No)

            If Not _isamFile.Status.OK Then
                lblMsg.Text = "Error: " & _isamFile.Status.ErrStr
                Return
            End If
            FillKeyValues(DVal)
        End Sub
        Private Sub btnLastSeq_Click(ByVal sender As Object, _
                                     ByVal e As System.EventArgs) _
                                     Handles btnLastSeq.Click
            lblMsg.Text = ""
            Dim DVal As DataRow = _isamFile.NewRow
            _isamFile.GetLastSeq(DVal, ISAMRecLock.No)

            If Not _isamFile.Status.OK Then
                lblMsg.Text = "Error: " & _isamFile.Status.ErrStr
                Return
            End If
            FillKeyValues(DVal)
        End Sub

        'RRN Retrieval
        '================================================
        Private Sub btnRRN_Click(ByVal sender As Object, _
                                 ByVal e As System.EventArgs) _
                                 Handles btnRRN.Click
            Dim Msg As String
            lblMsg.Text = ""
            ' The record number is trimmed and must be digits only before it is sent to GetRRN.
            txtRRN.Text = Trim(txtRRN.Text)

            Msg = CheckDigits(txtRRN.Text, False)
            If Msg <> "" Then
                lblMsg.Text = "Value must be digits 0-9."
                txtRRN.Focus()
                Exit Sub
            End If

            Dim DVal As DataRow = _isamFile.NewRow
            ' A first read without a lock confirms the record exists before either branch below
            ' uses it.
            _isamFile.GetRRN(txtRRN.Text, DVal, ISAMRecLock.No)

            If Not _isamFile.Status.OK Then
                lblMsg.Text = "Error: " & _isamFile.Status.ErrStr
                Return
            End If
            ' With no key fields on the form there is nothing to show a key in, so the record is
            ' read again with ISAMRecLock.Open and opened straight in the data form; otherwise its
            ' key values fill the key fields for a later Go.
            If fldK Is Nothing Then
                _isamFile.GetRRN(txtRRN.Text, DVal, ISAMRecLock.Open)
                If Not _isamFile.Status.OK Then
                    lblMsg.Text = "Error: " & _isamFile.Status.ErrStr
                    Return
                End If
                Dim frm As New FormData()
                frm.ShowDialog(_isamFile, DVal, _font, _icon, _mode)
            Else
                FillKeyValues(DVal)
            End If
        End Sub
        '================================================
        'ListKey Button
        '================================================
        Private Sub btnListKey_Click(ByVal sender As Object, _
                                     ByVal e As System.EventArgs) _
                                     Handles btnListKey.Click
            Dim frmList As New FormList()
            ' The mode is set back to CHANGE once the modal list window closes.
            frmList.ShowDialog(_isamFile, _font, _icon, "Keyed", 0, 1000)
            _mode = "CHANGE"
            SetMode()
        End Sub
        '================================================
        'ListSeq Button
        '================================================
        Private Sub btnListSeq_Click(ByVal sender As Object, _
                                     ByVal e As System.EventArgs) _
                                     Handles btnListSeq.Click
            Dim frmList As New FormList()
            frmList.ShowDialog(_isamFile, _font, _icon, "Seq", 0, 1000)
            _mode = "CHANGE"
            SetMode()
        End Sub
        '================================================
        'FillKeyValues Sub
        '================================================
        Private Sub FillKeyValues(ByVal DVal As DataRow)
            ' Copies the key columns of DVal into fldK in index-field order, formatting each by
            ' column type; it stops at the first null in a column that disallows nulls, leaving
            ' later fields as they were.
            Dim msg, tn As String
            Dim colnum As Int32
            Dim i As Int32
            For i = LBound(fldK) To UBound(fldK)        'Set key field values
                colnum = _isamFile.IndexDesc(_isamFile._OindexNum _
                                             ).IndexFld(i).ColNum
                ' Prefix that names the index column in the error text, e.g. "Field X, Value
                ' cannot be null."
                msg = "Field " & _isamFile.IndexDesc(_isamFile._OindexNum _
                                                     ).IndexFld(i).ColumnName & ", "
                ' The value's runtime type is tested first so DBNull is caught before the
                ' type-specific conversions below, which would fail on it.
                Select Case DVal(colnum).GetType().Name
                    Case tnDBNull
                        If _isamFile.DataColDesc(colnum _
                                ).AllowDBNull = False Then
                            fldK(i).Focus()
                            lblMsg.Text = msg _
                                            & "Value cannot be null."
                            Exit Sub
                        Else
                            ' A null in a nullable key column shows as an empty field, matching
                            ' how btnGo turns empty text back into DBNull.
                            fldK(i).Text = ""
                        End If
                    Case Else
                        tn = _isamFile.DataColDesc(colnum).DataTypeName
                        Select Case tn
                            Case tnBoolean
                                fldK(i).Checked = DVal(colnum)
                            Case tnByteArray
                                ' Byte arrays are shown as hex text, the same form btnGo accepts
                                ' and turns back into bytes with StrToHex.
                                fldK(i).Text = HexToStr(DVal(colnum))
                            Case Else
                                fldK(i).Text = DVal(colnum).ToString()
                        End Select
                End Select
            Next i

        End Sub

        '================================================
        ' VB.NET Help Button
        '================================================
        Private Sub btnHelp_Click(ByVal sender As Object, _
                                  ByVal e As System.EventArgs) _
                                  Handles btnHelp.Click
            ' Opens the help window with the same file, font and icon as this form.
            Dim h As New FormKeyHelp()
            h.ShowDialog(_isamFile, _font, _icon)
        End Sub
#End Region

    End Class

#End Region

#Region "Seq Data Entry Forms"

#Region "DataEntry Form Class"
    '================================================
    '   DataEntry Form
    '================================================
    Partial Private Class FormData
        WithEvents frmMore As Form

        Public Sub ShowDialog(ByVal IsamFile As ISAMFile, _
                              ByVal DataValue As DataRow, _
                              ByVal Font As Font, _
                              ByVal inIcon As Icon, _
                              ByVal Mode As String)
            ' The arguments are kept in fields so the rest of FormData can reach the file, row and
            ' mode after this call returns.
            Me._isamfile = IsamFile
            Me._font = Font
            Me._icon = inIcon
            Me._datavalue = DataValue
            Me._mode = Mode

            ' Controls are built from the font before any are filled, since the loop below indexes
            ' fldD by column number.
            Me.BldFormControls(Font)
            Me.frmData1.Text = "Edit File Data - " & Mode

            Dim j As Int32
            ' One slot per data column j, in DataColDesc order, which is also the row's column
            ' order.
            For j = 0 To Me._isamfile.DataColDesc.Length - 1
                ' A slot holding DBNull has no editor control, so that column is skipped.
                If Me.fldD(j).GetType.Name = tnDBNull Then
                    Continue For
                End If
                ' Chooses by the value's runtime type; for DBNull the column's declared type
                ' decides, so a Boolean shows as an unchecked box and every other type as empty
                ' text.
                Select Case DataValue(j).GetType.Name
                    Case tnDBNull
                        Select Case _isamfile.DataColDesc(j).DataTypeName
                            Case tnBoolean
                                fldD(j).Checked = False
                            Case Else
                                fldD(j).Text = ""
                        End Select
                    Case tnBoolean
                        fldD(j).Checked = DataValue(j)
                    Case tnByte
                        ' Numeric values are assigned directly and turned into text by VB's
                        ' implicit conversion.
                        fldD(j).Text = DataValue(j)
                    Case tnByteArray
                        ' Byte arrays are shown as hex text, the same form the key form uses.
                        fldD(j).Text = HexToStr(DataValue(j))
                    Case tnDateTime
                        fldD(j).Text = DataValue(j).ToString
                    Case tnDecimal
                        fldD(j).Text = DataValue(j)
                    Case tnInt16, tnShort
                        fldD(j).Text = DataValue(j)
                    Case tnInt32, tnInteger
                        fldD(j).Text = DataValue(j)
                    Case tnInt64, tnLong
                        fldD(j).Text = DataValue(j)
                    Case tnString
                        fldD(j).Text = DataValue(j)
                End Select
            Next j
            ' The data window is shown modally, so this method returns only after the user closes
            ' it.
            frmData1.ShowDialog()
        End Sub
    End Class
#End Region

#End Region

#End Region

End Class
