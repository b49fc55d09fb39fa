Imports System.Reflection

''' <summary>
''' Test helper: leaves the service's key manager as a matching key would (unlocked, no registry
''' recheck). Only tests use it; the licence check itself stays in force.
''' </summary>
Friend Module TestUnlock
    Friend Function UnlockedService() As USPSSignatureConfirmationService
        Dim service As New USPSSignatureConfirmationService
        Dim keyManager As Object = GetType(USPSSignatureConfirmationService).GetField("mKeyManager", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(service)
        keyManager.GetType().GetField("blnDLLUnlocked", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(keyManager, True)
        keyManager.GetType().GetField("blnUnlockCheck", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(keyManager, False)
        Return service
    End Function
End Module
