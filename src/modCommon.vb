''' <summary>
''' Converts an XmlDocument to a DataSet by delegating to a new WovenService instance on each call.
''' </summary>
Module modCommon
    Public Function cnvtToDs(ByVal xdoc As Xml.XmlDocument) As DataSet
        Return New WovenService().cnvtToDs(xdoc)
    End Function
End Module
