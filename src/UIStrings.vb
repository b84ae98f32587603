''' <summary>
''' The plug-in's own texts. SStr gives the text for an id, with the optional texts in the
''' places of %1 and %2.
''' </summary>
Public Class UIStrings
    Public Enum safStrings
        fileFileMask
        str_ExpDataError
        msg_FolderNotFound
        str_ErrXML
        msg_OverwriteFile
        msg_ExSuccess
    End Enum

    ''' <summary>
    ''' Each Case assigns the function's own name as its result, and the final step rewrites that
    ''' result. None of the six texts holds %1 or %2, so the rewrite leaves each of them unchanged.
    ''' </summary>
    Public Shared Function SStr(ByVal ID As safStrings, Optional ByVal Text1 As String = "", Optional ByVal Text2 As String = "") As String
        Select Case ID
            Case safStrings.fileFileMask
                SStr = "XML files (*.xml)|*.xml"
            Case safStrings.str_ExpDataError
                SStr = "The data could not be exported."
            Case safStrings.msg_FolderNotFound
                SStr = "The TSD folder set in the options was not found."
            Case safStrings.str_ErrXML
                SStr = "The file does not match the TSD schema"
            Case safStrings.msg_OverwriteFile
                SStr = "The person list file already exists. Overwrite it?"
            Case safStrings.msg_ExSuccess
                SStr = "The data was exported successfully."
        End Select
        ' %1 is replaced before %2, so a Text1 that itself contains "%2" would have that part
        ' replaced by Text2 as well. With the default empty texts, a placeholder simply
        ' disappears.
        SStr = Replace(Replace(SStr, "%1", Text1), "%2", Text2)
    End Function
End Class
