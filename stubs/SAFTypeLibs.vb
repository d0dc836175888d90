' Stand-in for the host program's type libraries SAFPluginNET, SAFTypeLibNET and SAFParamsTypeLib:
' only the members that KMDInfExp calls, in the form it calls them.

Namespace SAFPluginNET
    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As SAFTypeLibNET.ISAFCallback
        Property Properties As SAFParamsTypeLib.ISAFParams
        Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object
        Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean
        Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object
        ReadOnly Property ImportFileMask As String
        Property IsNETPlugin As Boolean
        Property Mode As String
    End Interface
End Namespace

Namespace SAFParamsTypeLib
    Public Interface ISAFParams
        Property Value(ByVal Name As String) As Object
    End Interface
End Namespace

Namespace SAFTypeLibNET
    Public Enum enuSAFNotifies
        SAFNotifyStepProgress
        SAFNotifySetMax
        SAFNotifySetText
        SAFNotifyClose
    End Enum

    <Flags>
    Public Enum SAFMsgBoxStyle
        SAFYesNo = 4
        SAFQuestion = 32
        SAFExclamation = 48
        SAFInformation = 64
    End Enum

    Public Enum SAFMsgBoxResult
        SAFYes = 6
        SAFNo = 7
    End Enum

    Public Enum SAFRecordSetType
        SAFForwardRS
    End Enum

    Public Enum SAFFindDirectionEnum
        SAFFindForward
    End Enum

    Public Interface ISAFCallback
        Sub Notify(ByVal ID As Integer, ByVal Notify As enuSAFNotifies, ByVal Text As String, ByVal Value As Object)
        Function MsgBox(ByVal ID As Integer, ByVal Text As String, ByVal Style As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal HelpContext As Integer) As SAFMsgBoxResult
    End Interface

    Public Interface ISAFObject
        Property SAFConnect As ISAFConnect
        Property Filter As String
        Property Parent As ISAFObject
        Function Field(ByVal Name As String) As Object
        ReadOnly Property EOF As Boolean
        Function Find(ByVal Criteria As String, ByVal Direction As SAFFindDirectionEnum) As Boolean
        Sub FirstRec()
        Sub NextRec()
        Property Bookmark As Object
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property Parent As ISAFConnect
        Function InitObject(ByVal SQL As String, ByVal Name As String, ByVal Caption As String, ByVal KeyField As String, ByVal RSType As SAFRecordSetType) As ISAFObject
        Function GetUserOption(ByVal IDUser As Integer, ByVal Category As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal Common As Boolean) As Object
    End Interface
End Namespace
