' Stand-in for ApUniqueIDMgrExt (the unique-ID manager editor extension). The extension only looks
' it up and checks that it is there, so the class has no members.
Imports ESRI.ArcGIS.Framework

Namespace ApUniqueIDMgrExt

    Public Class UniqueIDMgr
        Implements IExtension
    End Class

End Namespace
