' Shows the key-entry form for a new row and provides layout helpers that size and place Windows
' Forms controls from font measurements. EditData refuses the Std edition, a closed file or
' non-ReadWrite access, then passes this file, a fresh NewRow and the optional font and icon to
' FormKey.ShowDialog. Field widths measure a run of "W" characters capped at a maximum, while
' heights come from an auto-sized label.
Partial Public Class ISAMFile
    Public Sub EditData(Optional Font As Font = Nothing, Optional Icon As Icon = Nothing)
        InitStatus(False)
        Dim NewR As DataRow
        Dim ISAMKeyForm As FormKey

        ' Each guard records a MiscErr with its own message and returns before any row or form is
        ' created.
        If ISAMEdition = QUAVABEXEdition.Std Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = EdStdErrMeth("EditData")
            Exit Sub
        End If

        If _isOpen = False Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
            Exit Sub
        End If
        If _fileAccess <> ISAMAccess.ReadWrite Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not opened for ReadWrite."
            Exit Sub
        End If

        NewR = NewRow()

        ISAMKeyForm = New FormKey
        ISAMKeyForm.ShowDialog(Me, NewR, Font, Icon)
        ' OK is set once ShowDialog returns, whatever happened inside the form.
        _status.OK = True
    End Sub

    ''' <summary>
    ''' The cap applies before the 5 is added, so ten W's measuring 120 with MaxFldW 100 give 105.
    ''' </summary>
    Private Shared Function CalcWid(inW As Int32, inFont As Font, MaxFldW As Int32) As Int32
        Dim Retval As Int32

        Retval = CInt(GetStringWidth(BldW(inW), inFont))
        If Retval > MaxFldW Then
            Retval = MaxFldW
        End If
        Return Retval + 5
    End Function

    ''' <summary>
    ''' Four times the point size, so a 9-point font gives 36.
    ''' </summary>
    Private Shared Function CalcBtnMoreWid(inF As Font) As Int32
        Return CInt(inF.SizeInPoints * 4)
    End Function

    ''' <summary>
    ''' An auto-sized Label's height includes the label's own padding, not just the glyphs.
    ''' </summary>
    Private Shared Function GetStringHeight(sStr As String, fFont As Font) As Single
        Dim lbl As New Label
        lbl.AutoSize = True
        lbl.Font = fFont
        lbl.Text = sStr
        Return lbl.Size.Height
    End Function
    Private Shared Function GetStringWidth(sStr As String, fFont As Font) As Single
        Dim lbl As New Label
        Dim g As Drawing.Graphics
        Dim R As Single

        lbl.Font = fFont
        ' The label supplies the window handle Graphics needs, and both are disposed after
        ' measuring.
        g = Drawing.Graphics.FromHwnd(lbl.Handle)
        ' Adds a third of the point size to the measured width, e.g. 3 for a 9-point font.
        R = (g.MeasureString(sStr, fFont).Width) + (fFont.SizeInPoints / 3)
        g.Dispose()
        g = Nothing
        lbl.Dispose()
        Return R
    End Function
    Private Shared Function GetLabelWidth(sStr As String, fFont As Font) As Single
        Return GetStringWidth(sStr, fFont) + 2
    End Function

    ''' <summary>
    ''' For inL of 0 or less the loop never runs and Nothing is returned.
    ''' </summary>
    Private Shared Function BldW(inL As Int32) As String
        Dim Retval As String

        For Ctr As Int32 = 1 To inL
            Retval &= "W"
        Next
        Return Retval
    End Function

    Private Shared Sub BldTextBox(ByRef iFld As TextBox, iParent As Object, MSize As Int32, MLen As Int32,
                          x As Int32, y As Int32, MaxFldW As Int32, ByRef fldH As Int32, fldFont As Font)
        Dim s As String
        Dim w As Int32

        s = BldW(MSize)

        w = CInt(GetStringWidth(s, fldFont))
        If w > MaxFldW Then
            w = MaxFldW
        End If
        ' fldH first holds one W's height for ClientSize, then is replaced by the box's outer
        ' height, which callers use to place the next row.
        fldH = CInt(GetStringHeight("W", fldFont))

        iFld = New TextBox
        iFld.Parent = CType(iParent, Control)
        iFld.Location = New Point(x, y)
        iFld.ClientSize = New Size(w, fldH)
        iFld.Font = fldFont
        ' MaxLength limits typed characters separately from the width derived from MSize.
        iFld.MaxLength = MLen
        fldH = iFld.Size.Height
    End Sub

    Private Shared Sub BldButton(ByRef inButton As Button, inParent As Object, inText As String, inFont As Font,
                                 inLoc As Point)
        inButton = New Button
        inButton.Parent = CType(inParent, Control)
        inButton.Font = inFont
        inButton.Text = inText
        inButton.Location = inLoc
        inButton.AutoSize = False
        ' The margins plus a fixed 10 and 1 pixels are added to the measured text size.
        inButton.Width = CInt(GetStringWidth(inText, inFont) + inButton.Margin.Left + inButton.Margin.Right + 10)
        inButton.Height = CInt(GetStringHeight(inText, inFont) + inButton.Margin.Top + inButton.Margin.Bottom + 1)
    End Sub

    Private Shared Sub BldLabel(ByRef inLbl As Label, inParent As Object, inText As String, inFont As Font,
                                 inLoc As Point, inAutoSize As Boolean)
        inLbl = New Label
        inLbl.Parent = CType(inParent, Control)
        inLbl.Font = inFont
        inLbl.Text = inText
        inLbl.Location = inLoc
        inLbl.AutoSize = False
        inLbl.AutoSize = inAutoSize
    End Sub

    Private Shared Sub BldCheckBox(ByRef iFld As Object, MSize As Int32,
                          x As Int32, y As Int32, ByRef fldH As Int32)
        iFld = New CheckBox
        iFld.Location = New Point(x, y)
        fldH = iFld.Height
    End Sub
    Private Shared Function SetControlSize(ByRef inC As Object, inString As String, inFont As Font) As Point
        inC.Width = (GetStringWidth(inString, inFont)) + inC.Margin.Left + inC.Margin.Right + 1
        inC.Height = (GetStringHeight(inString, inFont) + inC.Margin.Top + inC.Margin.Bottom) + 1
    End Function

    ''' <summary>
    ''' A leading minus is allowed, the string is stored unconverted, and any failure, blank
    ''' included, returns the same message.
    ''' </summary>
    Private Shared Function ValToInt(ByRef outV As Object, inV As String) As String
        Dim Stat As String

        Stat = CheckDigits(inV, True)
        If Stat <> "" Then
            Return "Value must be numeric digits (0-9)."
        End If
        outV = inV
        Return ""
    End Function

    ''' <summary>
    ''' A 75-wide button at (10,20) with margin 6 gives (91,20); a missing button gives the default
    ''' Point (0,0).
    ''' </summary>
    Private Shared Function LocBtnRight(inBtn As Button, inMrg As Int32) As Point
        If inBtn Is Nothing Then
            Return Nothing
        End If
        Dim ReturnPoint As Point
        ReturnPoint.X = inBtn.Location.X + inBtn.Size.Width + inMrg
        ReturnPoint.Y = inBtn.Location.Y
        Return ReturnPoint
    End Function
    ''' <summary>
    ''' A 23-high button at (10,20) with margin 6 gives (10,49).
    ''' </summary>
    Private Shared Function LocBtnDown(inBtn As Button, inMrg As Int32) As Point
        If inBtn Is Nothing Then
            Return Nothing
        End If
        Dim ReturnPoint As Point
        ReturnPoint.X = inBtn.Location.X
        ReturnPoint.Y = inBtn.Location.Y + inBtn.Size.Height + inMrg
        Return ReturnPoint
    End Function

End Class
