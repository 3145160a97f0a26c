Option Strict On

Partial Public Class ISAMFile

    ''' <summary>
    ''' Public form of an index column; the internal IndexFldRec adds ColNum.
    ''' </summary>
    Public Structure IdxFldRec
        Public ColumnName As String
        Public AscDsc As EAD
    End Structure

    ''' <summary>
    ''' Public index description; IndexFld is Nothing until the caller allocates it.
    ''' </summary>
    Public Structure IdxRec
        Public AllowDupKey As Boolean
        Public Name As String
        Public IndexFld() As IdxFldRec
    End Structure

    Friend Structure IndexFldRec
        Public ColumnName As String
        Public ColNum As Integer
        Public AscDsc As EAD
    End Structure

    ''' <summary>
    ''' Internal counterpart of IdxRec, built from IndexFldRec entries.
    ''' </summary>
    Friend Structure IndexRec
        Public AllowDupKey As Boolean
        Public Name As String
        Public IndexFld() As IndexFldRec
    End Structure

    ''' <summary>
    ''' RRN starts as Nothing in a new value and must be sized before any slot is written.
    ''' </summary>
    Private Structure RRNNodeRec
        Public RightRBA As Long     ' Node to Right B+Tree Disk Node
        Public LeftRBA As Long      ' Node to Left B+Tree Disk Node
        Public ParentRBA As Long    ' Parent B+Tree Disk Node
        Public FirstRRN As Long

        Public Color As Integer
        Public RRN() As Long        ' [0] to [#RRNPerNode - 1]
    End Structure

    ''' <summary>
    ''' PrevRBA and NextRBA link available entries in both directions.
    ''' </summary>
    Private Structure NodeAvailRec
        Public RcdID As String
        Public PrevRBA As Long
        Public NextRBA As Long
    End Structure

    Private Structure sHdrDyn
        Public HdrDynLen As Integer         ' length of Dyn Data attributes in the Hdr

        ''' <summary>
        ''' These three arrays start as Nothing; allocate each before reading or writing an element.
        ''' </summary>
        Public RootRBA() As Long        ' IDMax - RRNRoot root disk B+Tree node points to current idx RRNs. in node
        Public FNodeAvail() As Long     ' IDMax - RRNRoot - first disk B+Tree node available
        Public LNodeAvail() As Long     ' IDMax - RRNRoot - last disk B+Tree node available
        Public FData As Long                    ' First Logical Data record
        Public LData As Long                    ' Last Logical Data record
        Public FDataAvail As Long               ' First Data Record Available
        Public LDataAvail As Long               ' Last Data Record Available
        Public NumRecs As Long              ' Number of Logical Data records
        Public LastRRN As Long              ' RRN Last data record was read at
        Public RRNRootRBA As Long       ' RRNRoot - root disk B+Tree node points to data RRNs. in node
        Public RRNSegLast As Long
    End Structure

    Private Structure sHdrStc
        Public HdrStcLen As Integer

        ''' <summary>
        ''' NodeLen and NodeDataLen start as Nothing and need sizing before use.
        ''' </summary>
        Public NodeLen() As Integer       ' [0] Size of B+Tree nodes, [1] Size of data rcds, [2] seg len of data rcds
        Public NodeDataLen() As Integer   ' [0] - length of B+Tree node w/o RRNs
        Public DataDataLen As Integer   ' Length of long Data records without the 4 byte RRN at start
        Public RRNSegSize As Integer
        Public Release As String        ' Release of software that created this file
        Public Encr As Boolean          ' True - data is encrypted with AES


        Public MaxLenErr As Boolean     ' True - throw error if data record > RecLen
        Public AESIV As String         ' AES Initialization Vector
        Public AESKey As String         ' AES key

        Public TableName As String
        Public AppRelease As String
    End Structure

End Class
