Imports System.Xml

Module modCommon
    Public Function cnvtToDs(ByVal xdoc As XmlDocument) As DataSet
        Return New WovenService().cnvtToDs(xdoc)
    End Function
End Module
