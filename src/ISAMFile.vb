' Holds the state and entry points of a disk-based indexed record file: layout offsets, lock and
' timeout settings, encryption buffers, index descriptions and cached header values, plus shared
' type descriptors used to map DataTable columns. The constructor fixes the program release and
' the lock and node header lengths. Create validates a template row and index description, writes
' a fresh header and closes the file again, so a caller must then call Open. Open resolves the
' active index and loads the static and dynamic headers under a header lock that it releases
' before returning, and Close releases locks and the stream. Most public members report failures
' through Status rather than by throwing.
Option Explicit On

Imports System.IO
Imports System.Data
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Security.Cryptography
Imports System.Reflection
Imports Microsoft.Win32

Partial Public Class ISAMFile

  ''' <summary>
  ''' Every edition check in this file compares against this field: under Std, Create rejects
  ''' AppRelease and Encryption, Open rejects an index name, and the three timing setters throw.
  ''' </summary>
  Public ReadOnly ISAMEdition As QUAVABEXEdition = QUAVABEXEdition.Std
  Friend ReadOnly _maxStdrecs As Integer = 1000     ' in Std edition, max # recs allowed in the data file

  ''' <summary>
  ''' Shared 8-digit release string, rewritten by every constructor call, read by PgmRel and copied
  ''' into _dtaRelease by Create; its layout is 2 digits major, 2 minor, 4 build, which PgmRel
  ''' splits with Mid at positions 1, 3 and 5.
  ''' </summary>
  Private Shared _pgmRelease As String
  ''' <summary>
  ''' Same 2-2-4 layout; PrevRel turns "01001101" into "01.00.1101", which Version parses as
  ''' 1.0.1101.
  ''' </summary>
  Private Const _prevRelease As String = "01001101"
  ''' <summary>
  ''' PrevUpdRel turns this into "01.00.0000", giving version 1.0.0.
  ''' </summary>
  Private Const _prevUpdRel As String = "01000000"
  Private Const _prodCd As UShort = 101

  Private Const _prk As String = "QUAVABEXKey"

  ' =============================== index node structure ===================================================
  ' nodes are retained in a red/black structure in main memory.
  ' when leaf nodes are needed to be written back to disk the structure retained in memory is walked and processed
  '   back to front.
  ' each node is maintained in a _NodeBuff<> location and has a node number
  Private _root() As ISAMNode     ' define size when index size is known
  Private _rrnSegRoot As RRNSegNode

  ' =============================== last key stuff =========================================================
  Private _lastKey As Object                    ' supports unique index values only
  Private _lastKeyStat As String
  Private _lastRRN As Long

  ' =============================== data file structure ====================================================
  Private _fs As FileStream
  Private _blankTable As DataTable

  ' =============================== general container ========================================================
  Private _holdRow As DataRow
  Private _isOpen As Boolean
  ''' <summary>
  ''' Records whether LockHdr succeeded during Open, so UnlockHdr is called there only when the lock
  ''' was actually obtained.
  ''' </summary>
  Private _hdrLocked As Boolean
  Private _status As ISAMStatus

  Private _createDataRRN As Long

  Private _fileName As String
  ''' <summary>
  ''' Index chosen in Open: 0 when no name is given and indexes exist, -1 when the file defines no
  ''' indexes, otherwise the position of the matched name in IndexDesc.
  ''' </summary>
  Private _OindexNum As Integer

  ' =============================== work vars for general ====================================================
  Private _rtnStr() As String
  Public bCnt As Integer
  Private _verNodeCount As Long

  ' =============================== encryption work vars ===================================================
  Private _EncrMsg As String
  ''' <summary>
  ''' Both arrays are declared with upper bound 31, so each holds 32 bytes (256 bits).
  ''' </summary>
  Private _Key(31) As Byte          ' encrypt and decrypt key
  Private _IV(31) As Byte           ' initialization vector for encryption decrypt
  Private _RM As New RijndaelManaged()

  ' =============================== work area =============================================================
  Private _WorkBuff(10000) As Byte

  ' =============================== general =================================================================
  Private _nodeHdrLen As Integer

  ' =============================== data file independent =====================================================
  Private _dataLockLen As Integer
  Private _dataHdrLen As Integer
  Private _rrnNodeLen As Integer

  ' =============================== actual data file ========================================================
  Private _dtaRelease As String
  ''' <summary>
  ''' Release of the open data file in the same 8-digit 2-2-4 layout as _pgmRelease; Create sets it
  ''' from _pgmRelease and DataRel parses it.
  ''' </summary>
  Private _dataLockRBA As Long
  ''' <summary>
  ''' The constructor sets this equal to _dataLockLen, so the data header starts exactly where the
  ''' data lock area ends.
  ''' </summary>
  Private _dataHdrOffset As Integer
  Private _dataDataOffset As Integer
  Private _HdrDynOffset As Integer
  Private _FileDataOffset As Integer

  ' ============================== open process ======================================================
  Private _openTimeOut As Integer = 60000   ' 60 seconds default
  ''' <summary>
  ''' Like _openTimeOut (60000 = 60 s) and _LockWaitInt (200 = 1/5 s) these values are milliseconds;
  ''' the setters allow -1 here and for _openTimeOut, but only positive values for _LockWaitInt.
  ''' </summary>
  Private _RecordTimeOut As Integer = -1    ' -1 means infinite
  Private _LockWaitInt As Integer = 200     ' 1/5 second
  Private _DataLockExpTime As DateTime      ' Date/Time record lock expires

  ' ============================ encrypt/decrypt =======================================================
  Private _password As String

  ' ============================== file access =========================================================
  Friend _fileAccess As ISAMAccess
  Friend _fileShare As ISAMShare

  ' ============================== node stuff ==========================================================
  Private Const _rbDft As Boolean = False         ' default node is black
  Friend Const _red As Integer = 1                      ' define color numbers (corresponds to Boolean value set above)
  Friend Const _black As Integer = 0                    ' define color numbers (corresponds to Boolean value set above)
  Private Const _memory As Integer = 0                   ' denotes in-memory

  ' ========================== defines =================================================================
  Private Const _nullRBA As Long = -1
  Private Const _nullRRN As Long = -1
  ''' <summary>
  ''' Long.MaxValue; together with _nullRRN (-1) and _rrnBOF (-2) the three sentinels lie outside 0
  ''' to Long.MaxValue - 1.
  ''' </summary>
  Private Const _rrnEOF As Long = 9223372036854775807
  Private Const _rrnBOF As Long = -2
  Private Const _lenLen As Integer = 4
  Private Const _encrAddl As Integer = 32
  Private Const _fsBuffSize As Integer = 8

  ' ========================== RRNSegNode parameters =====================================================
  Private Const _dftRRNSegSize As Integer = 1024

  ' ============================= general defines ========================================================
  Private Const _byteLen As Integer = 1
  Private Const _int16Len As Integer = 2
  Private Const _int32Len As Integer = 4
  Private Const _int64Len As Integer = 8
  Private Const _dateLen As Integer = 8
  Private Const _decimalLen As Integer = 16
  Private Const _booleanLen As Integer = 1
  Private Const _indexNumLen As Integer = 4                 ' number of bytes occupied by an index number as stored in a node record

  ' ============================= header area locking =====================================================
  Private Const _HdrLockTimeOut As Integer = -1             ' defines infinite timeout when getting hdr area lock
  Private Const _HdrLockOffset As Long = 0                  ' identifies the offset in the data file that is being locked
  Private Const _HdrLockLen As Integer = 8
  ''' <summary>
  ''' The lock region (offset 0, length 8) covers bytes 0 to 7 and ends exactly at this offset, so
  ''' the locked bytes and the region starting here do not overlap.
  ''' </summary>
  Private Const _HdrStcOff As Long = 8

  ' ============================ file share number =========================================================
  Private Const ERROR_SHARING_VIOLATION As Integer = 32
  Private Const ERROR_LOCK_VIOLATION As Integer = 33

  ' =============================== identifiers for record read in ========================================
  Private Const _RecIDNodeKey As String = "NK"          ' index node key record
  ''' <summary>
  ''' Each tag is two characters and all four differ.
  ''' </summary>
  Private Const _RecIDNodeAvail As String = "NA"        ' node available (for reuse) record
  Private Const _RecIDData As String = "RW"             ' key is: rrn
  Private Const _RecIDNodeRRN As String = "NR"          ' index node key record

  ' ========================== constants for last line fields ===============================================
  Private Const _nullLineNum As Long = -1               ' marks a node record as free (never assigned or has been deleted)
  Private Const _minLineNum As Long = 1                 ' record locked at min line number when trying to get header lock
  ''' <summary>
  ''' One below _rrnEOF; with _nullLineNum at -1 and _minLineNum at 1, usable line numbers run from
  ''' 1 to 9223372036854775806.
  ''' </summary>
  Private Const _maxLineNum As Long = 9223372036854775806

  ''' <summary>
  ''' working storage buffers to hold index level nodes while being worked on
  '''   _NodeBuff(0, x) is main index (file index is 0)
  ''' </summary>
  ''' <remarks></remarks>
  Friend _NodeBuff(0, 30) As NodeBuffRec                ' buffers needed to process index nodes (max hgt of 31 levels was selected - set dynamically later), 

  ' ========== header level variables ==========================================================================
  Private _HdrStc As sHdrStc        ' static variables in header
  Private _HdrDyn As sHdrDyn        ' dynamic variables in header

  ' =============================== index arrangement =========================================================
  Friend IndexDesc() As IndexRec     ' one record for each index; subelements define fields for each index
  Friend DataColDesc() As DataColRec  ' describes each data file column

  ' =============================== assembly information ======================================================
  Private objCopyright As AssemblyCopyrightAttribute = CType(Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly, GetType(AssemblyCopyrightAttribute)), AssemblyCopyrightAttribute)
  Private objProductName As AssemblyProductAttribute = CType(Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly, GetType(AssemblyProductAttribute)), AssemblyProductAttribute)
  Private objCompany As AssemblyCompanyAttribute = CType(Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly, GetType(AssemblyCompanyAttribute)), AssemblyCompanyAttribute)
  Private objTrademark As AssemblyTrademarkAttribute = CType(Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly, GetType(AssemblyTrademarkAttribute)), AssemblyTrademarkAttribute)
  ''' <summary>
  ''' Instance field initializers run in declaration order, so the attribute fields above are
  ''' already set when these lines read them, and CatRegKey is set before CompRegKey and ProdRegKey
  ''' are built from it.
  ''' </summary>
  Private ReadOnly InternalProductName As String = objProductName.Product.ToString
  Private ReadOnly InternalCompanyName As String = objCompany.Company.ToString
  Private ReadOnly CatRegKey As String = "Software"
  Private ReadOnly CompRegKey As String = CatRegKey & "\" & InternalCompanyName
  ''' <summary>
  ''' Example: with company "C" and product "P", CompRegKey is "Software\C" and ProdRegKey is
  ''' "Software\C\P".
  ''' </summary>
  Private ReadOnly ProdRegKey As String = CompRegKey & "\" & InternalProductName

  ' =============================== conversion constants ======================================================
  Private Const _hexDigits As String = "0123456789ABCDEF"
  Private Const ConstZeros As String = "0000000000000000000000000000000000000000"
  Private Const byteW As Integer = 3
  Private Const int16W As Integer = 6
  Private Const int32W As Integer = 9
  Private Const int64W As Integer = 12
  Private Const decW As Integer = 12
  Private Const dateW As Integer = 15
  Private Const byteML As Integer = 4
  Private Const int16ML As Integer = 6
  Private Const int32ML As Integer = 9
  Private Const int64ML As Integer = 12
  Private Const decML As Integer = 28
  Private Const dateML As Integer = 30

#Region "Shared Vars"
  ' =========================== tp statements for idenifiers =================================================
  Public Shared ReadOnly tpDecimal As Type = Type.GetType("System.Decimal")
  Public Shared ReadOnly tpInt16 As Type = Type.GetType("System.Int16")
  Public Shared ReadOnly tpInt32 As Type = Type.GetType("System.Int32")
  Public Shared ReadOnly tpInt64 As Type = Type.GetType("System.Int64")
  Public Shared ReadOnly tpString As Type = Type.GetType("System.String")
  Public Shared ReadOnly tpDateTime As Type = Type.GetType("System.DateTime")
  Public Shared ReadOnly tpBoolean As Type = Type.GetType("System.Boolean")
  Public Shared ReadOnly tpByte As Type = Type.GetType("System.Byte")
  Public Shared ReadOnly tpByteArray As Type = Type.GetType("System.Byte[]")

  Public Shared ReadOnly tnDecimal As String = Type.GetType("System.Decimal").Name
  ''' <summary>
  ''' tnShort, tnInteger and tnLong hold the Visual Basic keyword spellings, kept beside the
  ''' framework names tnInt16, tnInt32 and tnInt64.
  ''' </summary>
  Public Shared ReadOnly tnShort As String = "Short"
  Public Shared ReadOnly tnInt16 As String = Type.GetType("System.Int16").Name
  Public Shared ReadOnly tnInteger As String = "Integer"
  Public Shared ReadOnly tnInt32 As String = Type.GetType("System.Int32").Name
  Public Shared ReadOnly tnLong As String = "Long"
  Public Shared ReadOnly tnInt64 As String = Type.GetType("System.Int64").Name
  Public Shared ReadOnly tnString As String = Type.GetType("System.String").Name
  Public Shared ReadOnly tnDateTime As String = Type.GetType("System.DateTime").Name
  Public Shared ReadOnly tnBoolean As String = Type.GetType("System.Boolean").Name
  Public Shared ReadOnly tnByte As String = Type.GetType("System.Byte").Name
  Public Shared ReadOnly tnByteArray As String = Type.GetType("System.Byte[]").Name
  Public Shared ReadOnly tnDBNull As String = "DBNull"      ' DataTable does not use "System.DBNull"

  Public Shared ReadOnly DftFileExt As String = "bDB"

#End Region

  ''' <summary>
  ''' Derives _pgmRelease from the executing assembly's version; because it is Shared, each new
  ''' instance rewrites it for all instances. _dataHdrOffset must be assigned after _dataLockLen
  ''' because it copies that value.
  ''' </summary>
  Public Sub New()
    Try
      Dim objPgmVer As New Version(Assembly.GetExecutingAssembly.GetName.Version.ToString)
      ' The widths 2, 2 and 4 must match the Mid slices in PgmRel, PrevRel, PrevUpdRel and
      ' DataRel, or those properties split the string at the wrong places.
      _pgmRelease = ZeroFill(objPgmVer.Major, 2) & ZeroFill(objPgmVer.Minor, 2) & ZeroFill(objPgmVer.Build, 4)
    Catch ex As Exception
      ' PgmRel parses this fallback as "00.00.0000", which is version 0.0.0.
      _pgmRelease = "00000000"
    End Try
    _dataLockLen = CalcDataLockLen()
    _dataHdrOffset = _dataLockLen
    _nodeHdrLen = CalcNodeHdrLen()
  End Sub

#Region "Properties"

  ''' <summary>
  ''' Requires an open file. An empty AppRelease in the static header returns Nothing with Status
  ''' OK, while an unparseable one returns Nothing with a MiscErr status; this is the only property
  ''' here that sets Status.
  ''' </summary>
  Public ReadOnly Property AppRel() As Version
    Get
      Dim objVer As Version = Nothing
      InitStatus(False)
      If Not _isOpen Then
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = "ISAMFile is not open"
        Return Nothing
      End If
      If _HdrStc.AppRelease <> "" Then
        Try
          objVer = New Version(_HdrStc.AppRelease)
        Catch ex As Exception
          _status.ErrNum = ISAMErrNum.MiscErr
          _status.MiscErr = True
          _status.ErrStr = "Error retrieving app version:" & ex.Message
          Return Nothing
        End Try
      End If
      _status.OK = True
      Return objVer
    End Get
  End Property

  ''' <summary>
  ''' Shared, so it works without an open file; if no constructor has run yet or the string cannot
  ''' be parsed, the Catch returns Nothing.
  ''' </summary>
  Public Shared ReadOnly Property PgmRel() As Version
    Get
      Dim objVer As Version
      Try
        objVer = New Version(Mid(_pgmRelease, 1, 2) & "." & Mid(_pgmRelease, 3, 2) & "." & Mid(_pgmRelease, 5, 4))
      Catch ex As Exception
        Return Nothing
      End Try
      Return objVer
    End Get
  End Property

  Public Shared ReadOnly Property PrevRel() As Version
    Get
      Dim objVer As Version
      Try
        objVer = New Version(Mid(_prevRelease, 1, 2) & "." & Mid(_prevRelease, 3, 2) & "." & Mid(_prevRelease, 5, 4))
      Catch ex As Exception
        Return Nothing
      End Try
      Return objVer
    End Get
  End Property

  Public Shared ReadOnly Property PrevUpdRel() As Version
    Get
      Dim objVer As Version
      Try
        objVer = New Version(Mid(_prevUpdRel, 1, 2) & "." & Mid(_prevUpdRel, 3, 2) & "." & Mid(_prevUpdRel, 5, 4))
      Catch ex As Exception
        Return Nothing
      End Try
      Return objVer
    End Get
  End Property

  ''' <summary>
  ''' Returns Nothing when closed or when _dtaRelease does not parse; unlike AppRel it leaves Status
  ''' untouched.
  ''' </summary>
  Public ReadOnly Property DataRel() As Version
    Get
      If Not IsOpen Then Return Nothing
      Dim objVer As Version
      Try
        objVer = New Version(Mid(_dtaRelease, 1, 2) & "." & Mid(_dtaRelease, 3, 2) & "." & Mid(_dtaRelease, 5, 4))
      Catch ex As Exception
        Return Nothing
      End Try
      Return objVer
    End Get
  End Property

  Public ReadOnly Property FileName() As String
    Get
      If Not IsOpen Then
        Return Nothing
      Else
        Return _fileName
      End If
    End Get
  End Property

  ''' <summary>
  ''' Builds a separate IdxDesc from IndexDesc: each array is freshly allocated by ReDim with the
  ''' same upper bounds, and only Name, AllowDupKey and each field's ColumnName and AscDsc are
  ''' copied, so resizing the returned arrays does not reach IndexDesc. Returns Nothing when closed
  ''' or when no indexes are defined.
  ''' </summary>
  Public ReadOnly Property IndxDesc() As IdxDesc
    Get
      Dim i As Integer
      Dim j As Integer
      If Not _isOpen Then Return Nothing
      If IndexDesc Is Nothing Then Return Nothing
      Dim rtnDesc As New IdxDesc
      ReDim rtnDesc.Idx(UBound(IndexDesc))
      For i = 0 To UBound(rtnDesc.Idx)
        rtnDesc.Idx(i).AllowDupKey = IndexDesc(i).AllowDupKey
        ReDim rtnDesc.Idx(i).IndexFld(UBound(IndexDesc(i).IndexFld))
        For j = 0 To UBound(rtnDesc.Idx(i).IndexFld)
          rtnDesc.Idx(i).IndexFld(j).AscDsc = IndexDesc(i).IndexFld(j).AscDsc
          rtnDesc.Idx(i).IndexFld(j).ColumnName = IndexDesc(i).IndexFld(j).ColumnName
        Next
        rtnDesc.Idx(i).Name = IndexDesc(i).Name
      Next
      Return rtnDesc
    End Get
  End Property

  Public ReadOnly Property IsOpen() As Boolean
    Get
      Return _isOpen
    End Get
  End Property

  ''' <summary>
  ''' Reads the dynamic header cached by ReadHdrDyn during Open; like NumRecords it returns 0 when
  ''' closed, so 0 alone does not tell an empty file from a closed one.
  ''' </summary>
  Public ReadOnly Property LastRRN() As Long
    Get
      If Not IsOpen Then
        Return 0
      Else
        Return _HdrDyn.LastRRN
      End If
    End Get
  End Property

  ''' <summary>
  ''' The edition check comes before the value check; 0 and negatives throw, since this interval has
  ''' no infinite setting.
  ''' </summary>
  Public Property LockWaitInterval() As Integer
    Get
      Return _LockWaitInt
    End Get
    Set(ByVal value As Integer)
      If ISAMEdition = QUAVABEXEdition.Std Then Throw New Exception(EdStdErrFeat("LockWaitInterval"))
      If value > 0 Then
        _LockWaitInt = value
      Else
        Throw New Exception("Value must be > zero.")
      End If
    End Set
  End Property

  Public ReadOnly Property NumRecords() As Long
    Get
      If Not IsOpen Then
        Return 0
      Else
        Return _HdrDyn.NumRecs
      End If
    End Get
  End Property

  ''' <summary>
  ''' Accepts -1 (no limit) or any positive value; 0 and values below -1 throw.
  ''' </summary>
  Public Property OpenTimeOut() As Integer
    Get
      Return _openTimeOut
    End Get
    Set(ByVal value As Integer)
      If ISAMEdition = QUAVABEXEdition.Std Then Throw New Exception(EdStdErrFeat("OpenTimeOut"))
      If value = -1 Or value > 0 Then
        _openTimeOut = value
      Else
        Throw New Exception("Value must be -1 or > zero.")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Same rule as OpenTimeOut: -1 or positive, anything else throws.
  ''' </summary>
  Public Property RecordTimeOut() As Integer
    Get
      Return _RecordTimeOut
    End Get
    Set(ByVal value As Integer)
      If ISAMEdition = QUAVABEXEdition.Std Then Throw New Exception(EdStdErrFeat("RecordTimeOut"))
      If value = -1 Or value > 0 Then
        _RecordTimeOut = value
      Else
        Throw New Exception("Value must be -1 or > zero.")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Holds the outcome of the most recent operation; callers read it after Create, Open, Close and
  ''' AppRel, which report errors here instead of throwing.
  ''' </summary>
  Public ReadOnly Property Status() As ISAMStatus
    Get
      Return _status
    End Get
  End Property

#End Region

#Region "Create"

  ''' <summary>
  ''' Checks run in order: the object must be closed, an existing file needs OverWrite, then the
  ''' template row, blank table and index description are converted, then edition limits are
  ''' applied; any failure sets Status and exits before a stream is opened. Once the stream opens,
  ''' every path, including exceptions, reaches CloseFile, so Create leaves the file closed and
  ''' _isOpen unchanged, and Open must follow before records are used.
  ''' </summary>
  Public Sub Create(ByVal FileName As String, ByVal TemplateRow As DataRow, ByVal IdxDesc As IdxDesc, ByVal Attrs As CreateAttrs, Optional ByVal OverWrite As Boolean = False)
    Dim errMsg As String
    Dim appRel As String
    Dim rrnSegSize As Integer
    Dim objVer As Version
    Try
      InitStatus(False)
      If _isOpen Then
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = "ISAMFile cannot be open"
        Exit Sub
      End If
      If File.Exists(FileName) Then
        If Not OverWrite Then
          _status.ErrNum = ISAMErrNum.MiscErr
          _status.MiscErr = True
          _status.ErrStr = "File " & FileName & " already exists."
          Exit Sub
        End If
      End If
      ' Set before the conversions because the FileStream below is opened from _fileName.
      _fileName = FileName
      errMsg = DataRowToDesc(TemplateRow)
      If errMsg <> "" Then
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = errMsg
        Exit Sub
      End If
      errMsg = BldBlankTable()
      If errMsg <> "" Then
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = errMsg
        Exit Sub
      End If
      errMsg = IdxToDesc(IdxDesc)
      If errMsg <> "" Then
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = errMsg
        Exit Sub
      End If
      Select Case ISAMEdition
        Case QUAVABEXEdition.Std
          If Attrs.AppRelease IsNot Nothing Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = EdStdErrParm("AppRelease")
            Exit Sub
          End If
        Case QUAVABEXEdition.Pro
          If Attrs.AppRelease IsNot Nothing Then
            objVer = New Version
            Try
              appRel = Attrs.AppRelease.ToString
            Catch ex As Exception
              _status.ErrNum = ISAMErrNum.MiscErr
              _status.MiscErr = True
              _status.ErrStr = "Version error:" & ex.Message
              Exit Sub
            End Try
          End If
      End Select
      If ISAMEdition = QUAVABEXEdition.Std Then
        If Attrs.Encryption Then
          _status.ErrNum = ISAMErrNum.MiscErr
          _status.MiscErr = True
          _status.ErrStr = EdStdErrParm("Encryption")
          Exit Sub
        End If
      End If
      Try
        ' FileShare.None keeps other handles out of the file while the new header is written.
        _fs = New FileStream(_fileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
        _dtaRelease = _pgmRelease
        ResetHdr()
      Catch ex As Exception
        errMsg = "Error creating disk file: " & ex.Message
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = errMsg
        GoTo CloseFile
      End Try
      ' An RRNSegSize of 0 selects _dftRRNSegSize (1024); any other value is passed through
      ' unchanged.
      If Attrs.RRNSegSize = 0 Then
        rrnSegSize = _dftRRNSegSize
      Else
        rrnSegSize = Attrs.RRNSegSize
      End If
      errMsg = InitFileHeader(Attrs.Encryption, Attrs.AESIV, Attrs.AESKey, Attrs.TableName, Attrs.MaxLenErr, Attrs.AppRelease, rrnSegSize)
      If errMsg <> "" Then
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = errMsg
        ' Skips SetStaticVars and the remaining setup, leaving the error in Status, then falls
        ' through to CloseFile.
        Exit Try
      End If
      SetStaticVars()
      ResetWorkVars()
      ResetCur("B")
      _status.OK = True
    Catch ex As Exception
      errMsg = ex.Message
      _status.ErrNum = ISAMErrNum.MiscErr
      _status.MiscErr = True
      _status.ErrStr = errMsg
    End Try
CloseFile:
    If _fs IsNot Nothing Then
      Try
        _fs.Close()
      Catch ex As Exception
      End Try
    End If
  End Sub

#End Region

#Region "Open / Close"

  ''' <summary>
  ''' Checks that need no stream run first: already open, the Pro password, the Std index-name limit
  ''' and file existence. After OpenDiskFile succeeds, the static header, blank table, index choice
  ''' and dynamic header are read while the header lock is held. _isOpen and Status OK are set only
  ''' when every step succeeds; on any error the stream is closed and the message is copied into
  ''' Status.
  ''' </summary>
  Public Sub Open(ByVal FileName As String, ByVal FileAccess As ISAMAccess, ByVal FileShare As ISAMShare, Optional ByVal Password As String = "", Optional ByVal IndexName As String = "")
    Dim idxList As String = Nothing
    InitStatus(False)
    Dim i As Integer
    Dim idxNum As Integer
    Dim errMsg As String
    If _isOpen Then
      _status.ErrNum = ISAMErrNum.MiscErr
      _status.MiscErr = True
      _status.ErrStr = "ISAMFile is already open."
      Exit Sub
    End If
    _password = Password
    If ISAMEdition = QUAVABEXEdition.Pro Then
      If Not ChkPW(_password) Then
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = "Your IXTADOR password has expired."
        Exit Sub
      End If
    End If
    IndexName = Trim(IndexName)
    If ISAMEdition = QUAVABEXEdition.Std Then
      If IndexName <> "" Then
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = EdStdErrParm("Index")
        Exit Sub
      End If
    End If
    If Not File.Exists(FileName) Then
      _status.ErrNum = ISAMErrNum.MiscErr
      _status.MiscErr = True
      _status.ErrStr = "File " & FileName & " not found."
      Exit Sub
    End If
    _fileName = FileName
    _fileAccess = FileAccess
    _fileShare = FileShare
    errMsg = OpenDiskFile()
    If errMsg = "" Then
      UnlockDataRec()
      Try
        _hdrLocked = LockHdr()
        If Not _hdrLocked Then
          errMsg = "Unable to get HdrLock"
          Exit Try
        End If
        errMsg = ReadHdrStc()
        If errMsg <> "" Then Exit Try
        errMsg = BldBlankTable()
        If errMsg <> "" Then
          _status.ErrStr = errMsg
          Exit Try
        End If
        ' Example: with indexes "Cust" and "Zip", an empty name selects 0; "zip" matches index 1
        ' because both sides are lower-cased; "Name" fails with a message listing "Cust, Zip".
        If IndexName = "" Then
          If IndexDesc Is Nothing Then
            idxNum = -1
          Else
            idxNum = 0
          End If
        Else
          If IndexDesc Is Nothing Then
            errMsg = "No indexes are defined for this file."
            Exit Try
          End If
          idxNum = -1
          For i = 0 To UBound(IndexDesc)
            If LCase(IndexName) = LCase(IndexDesc(i).Name) Then
              idxNum = i
              Exit For
            End If
            ' Only names passed over are collected, so the list is complete only when no match is
            ' found, which is the one case where it is used.
            AddMsg(idxList, IndexDesc(i).Name, ", ")
          Next
          If idxNum = -1 Then
            errMsg = "Index Name " & IndexName & " not found in list (" & idxList & ")."
            Exit Try
          End If
        End If
        _OindexNum = idxNum
        errMsg = ReadHdrDyn()
        If errMsg <> "" Then Exit Try
        ResetCur("B")
        ' Set last, so a failure in any earlier step leaves the object reported as closed.
        _isOpen = True
        _status.OK = True
      Catch ex As Exception
        errMsg = ex.Message
      End Try
    End If
    ' Runs on both the success and error paths, so the header lock is released before Open
    ' returns.
    If _hdrLocked Then UnlockHdr()
    If errMsg <> "" Then
      If _fs IsNot Nothing Then
        Try
          _fs.Close()
        Catch ex As Exception
        End Try
        _isOpen = False
      End If
      _status.ErrNum = ISAMErrNum.MiscErr
      _status.MiscErr = True
      _status.ErrStr = errMsg
    End If
  End Sub

  ''' <summary>
  ''' _isOpen is cleared first so IsOpen and the open-only properties report closed even if
  ''' releasing locks or closing the stream throws; those exceptions are swallowed and Status ends
  ''' OK.
  ''' </summary>
  Public Sub Close()
    InitStatus(False)
    _isOpen = False
    Dim errMsg As String = Nothing
    Try
      UnlockDataRec()
      UnlockHdr()
    Catch ex As Exception
    End Try
    If _fs IsNot Nothing Then
      Try
        _fs.Close()
      Catch ex As Exception
      End Try
    End If
    _status.OK = True
    If errMsg <> "" Then
      _status.ErrNum = ISAMErrNum.MiscErr
      _status.MiscErr = True
      _status.ErrStr = errMsg
    End If
  End Sub

#End Region

End Class
