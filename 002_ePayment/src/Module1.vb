''' <summary>
''' Holds fifteen shared String fields that any project code can read or write; each stays Nothing
''' until assigned.
''' </summary>
Module Module1
    Public strAcDedType, strAcAssYear, strAcTANNo, strAcFullName, strAcFLATNO, strAcBUILDING, strAcROAD, strAcAREA, strAcCITY, strAcSTATE, strAcPIN, strAcTds, strAcBank, strAcEmail, strAcMobile As String

End Module
