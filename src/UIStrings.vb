Module UIStrings
    Public Enum safStrings
        str_FileFilterText
        str_msgTaxRate_Comment
        str_msgCompanyRegNo
        str_OverwriteFile
        msg_ExSuccess
    End Enum

    ' The text of ID from the resources, with %1 and %2 replaced by Text1 and Text2.
    Public Function SStr(ByVal ID As safStrings, Optional ByVal Text1 As String = "", Optional ByVal Text2 As String = "") As String
        Return Replace(Replace(My.Resources.ResourceManager.GetString(ID.ToString()), "%1", Text1), "%2", Text2)
    End Function
End Module
