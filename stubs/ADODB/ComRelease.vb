' Part of the stand-ins (ADO, SAP B1 DI / UI API, Crystal Reports): their objects are plain .NET
' objects, not COM objects. The project's code releases each COM object it used with
' Marshal.ReleaseComObject, which Mono refuses for any non-COM object ("Value must be a Com
' object"). Install makes that release a no-op for non-COM objects, as releasing the last
' reference of a stand-in object is: every stand-in calls it once when first used.
Imports HarmonyLib
Imports System.Runtime.InteropServices

Public Module ComRelease
    Private Installed As Boolean = False

    Public Sub Install()
        SyncLock GetType(ComRelease)
            If Installed Then Exit Sub
            Installed = True
            Call New Harmony("stubs.ComRelease").Patch(GetType(Marshal).GetMethod("ReleaseComObject"),
                                                       New HarmonyMethod(GetType(ComRelease).GetMethod("ReleaseStandIn")))
        End SyncLock
    End Sub

    ''' <summary>Runs before Marshal.ReleaseComObject: a stand-in object is released at once.</summary>
    Public Function ReleaseStandIn(o As Object, ByRef __result As Integer) As Boolean
        If o Is Nothing OrElse Marshal.IsComObject(o) Then Return True
        __result = 0
        Return False
    End Function
End Module
