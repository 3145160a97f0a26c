' Shows a modal dialog for one DataRow of an ISAMFile, using a single Form that the class keeps
' for its whole life. ShowDialog stores the file, row, font and icon in class fields and builds
' the controls once. It then reopens the same form in a loop until the user cancels.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.CodeDom
Partial Public Class ISAMFile
	
	
	#Region "FORMKEY"
    
    ' Definition
    Partial Private Class FormKey
        
        ''' <summary>
        ''' The one form is reused on every pass of the dialog loop, so controls built once stay in
        ''' place between showings.
        ''' </summary>
        Private frmKey1 As Form = new Form
        
        Private MaxFldW As Integer = 800
        Private MaxLblW As Integer = 500
        Private MinFrmH As Integer = 300
        Private MinFrmW As Integer = 400
        Private MsgW As Integer
        Private MsgH As Integer
        Private MsgX As Integer
        Private MsgY As Integer
        Private TtlMrg As Integer = 20
        Private MrgT As Integer = 20
        Private MrgB As Integer = 20
        Private MrgL As Integer = 20
        Private MrgR As Integer = 20
        Private MrgLn As Integer = 2
        Private MrgCln As Integer = 10
        Private MrgBtn As Integer = 15
        Private MrgBtnV As Integer = 5
        Private chkBoxW As Integer = 70
        Private chkBoxH As Integer = 17

        Public Sub ShowDialog(ByVal IsamFile As ISAMFile, _
                                ByVal DataValue As DataRow, _
                                ByVal inFont As Font, _
                                ByVal inIcon As Icon)
            _isamFile = IsamFile
            if inFont IsNot Nothing then 
                _font = inFont
            Else
                ' With no caller font, regular 8.5-point Arial is used, so the label and field
                ' fonts set below always get a value.
                _font = New Font("Arial", 8.5, FontStyle.Regular)
            End If
            _icon = inIcon
            _datavalue = DataValue
            lblFont = _font
            fldFont = _font
			
            ' Form Stuff
            BldFormControls(_font)
			
			Dim dgRes As DialogResult
            ' Only Cancel ends the loop. Any other result resets the mode to CHANGE and shows the
            ' form again.
            Do While True
                _mode = "CHANGE"
                SetMode
                dgRes = frmKey1.ShowDialog
                If dgRes = DialogResult.Cancel Then Exit Sub
            Loop
        End Sub
    End Class
	#End Region
	
End Class
