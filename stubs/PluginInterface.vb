' Stand-in for the host program's framework: the header record that the host hands the plug-in.
Namespace PluginInterface
    Public Class PluginCommon
        Public Class HeadRecType
            Public defPARTID, defDATIME, defPLANT, defOPERATOR, defCMM, defCMMPROG, defSHIFT, defTOOL, defPath As String
            Public defOutFileFormat, defOutFileName, defOutFileType, defVEHFAM, defTCPIP, defSUPCODE, defRELORG, defLAB As String
            Public defDIVISION, defDATAMEASTYPE, defBUILDTYPE, defPROGRAM, defDATASETNAME As String
            Public dtDATIME As Date
            Public defSINGLEOUTFILE, IsNominal As Integer
            Public defDATASOURCE_ID, defPARTNUM_ID, defDATASET_ID, defDEVICE_ID As Integer
        End Class
    End Class
End Namespace
