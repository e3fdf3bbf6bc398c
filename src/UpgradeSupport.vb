' The engine's globals, held once for the whole program (used as UpgradeSupport.TV3D65TVGlobals_definst and unqualified).
Friend Module UpgradeSupport
    Friend TV3D65TVGlobals_definst As New MTV3D65.TVGlobals
End Module
