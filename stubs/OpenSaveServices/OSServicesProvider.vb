' Stand-in for the outside open/save services: the provider behind IOSServicesProvider, with its
' open and save dialogs over the objects of the stand-in back-end server.
Imports com.sap.bi.et.common.BExObjects

Namespace com.sap.bi.et.BExOpenSaveServices

    Friend Class OSServicesProvider
        Implements IOSServicesProvider

        Public Property B4HANA As Boolean Implements IOSServicesProvider.B4HANA

        Public Function OpenObject(ByVal iType As BExObjectType, ByVal iInitialObject As OSObjectInformation, ByVal iFolder As OSFolderInformation, ByVal iTitle As String) As OSOpenResult Implements IOSServicesProvider.OpenObject
            Throw New NotImplementedException("The open dialog is not written yet.")
        End Function

        Public Function SaveObjectAsNew(ByVal iType As BExObjectType, ByVal iObjKey As String, ByVal iText As String, ByVal iFolder As OSFolderInformation, ByVal iTitle As String) As OSSaveAsNewResult Implements IOSServicesProvider.SaveObjectAsNew
            Throw New NotImplementedException("The save dialog is not written yet.")
        End Function

        Public Sub PostProcessSaveAsNew(ByVal iResult As OSSaveAsNewResult) Implements IOSServicesProvider.PostProcessSaveAsNew
            Dim lMessages As com.sap.bi.et.common.BExMsg.BExMessages = Nothing
            PostProcessSaveAsNew(iResult, lMessages)
        End Sub

        Public Sub PostProcessSaveAsNew(ByVal iResult As OSSaveAsNewResult, ByRef eMessages As com.sap.bi.et.common.BExMsg.BExMessages) Implements IOSServicesProvider.PostProcessSaveAsNew
            Throw New NotImplementedException("Storing a saved object is not written yet.")
        End Sub
    End Class

End Namespace
