' Outcome of an operation: one Boolean per ISAMErrNum name, plus a numeric code, message and RRN.
Option Strict On

Public Structure ISAMStatus
    Public OK As Boolean
    Public DupKey As Boolean
    Public EOF As Boolean
    Public MiscErr As Boolean
    Public NoRecRead As Boolean
    Public NotFound As Boolean
    Public PosLost As Boolean
    Public PosNotSet As Boolean
    Public ResourceLocked As Boolean

    Public ErrNum As Integer
    Public ErrStr As String
    Public RRN As Long
    ''' <summary>
    ''' Nothing until assigned, because a new structure does not allocate its arrays.
    ''' </summary>
    Public DupKeyIdx() As Integer
End Structure
