' Stand-in for the outside open/save services of the front end (the dialogs that list, open
' and save the back-end server's objects), which cannot be had here. Only the members the
' library calls; the dialogs are plain Windows Forms dialogs over the stand-in server's objects.

Namespace com.sap.bi.et.BExOpenSaveServices

    Public Enum OSDataProvType
        BEx
    End Enum

    ''' <summary>
    ''' An object of the server: its type, technical name, text and key, and the InfoProvider it
    ''' belongs to (AttributeKey, AttributeText).
    ''' </summary>
    Public Class OSObjectInformation
        Public Property ObjType As BExObjectType
        Public Property SubObjType As BExObjectType
        Public Property ObjTechName As String
        Public Property ObjText As String
        Public Property ObjKey As String
        Public Property AttributeKey As String
        Public Property AttributeText As String
    End Class

    Public Class OSFolderInformation
        Public Property FolderID As String
        Public Property FolderText As String
    End Class

    ''' <summary>
    ''' The object picked in the open dialog; Nothing in ObjectInfo when the dialog was cancelled.
    ''' </summary>
    Public Class OSOpenResult
        Public Property ObjectInfo As OSObjectInformation
    End Class

    Public Class OSSaveAsNewResult
        Public Property ObjectInfo As OSObjectInformation
        Public Property ObjectSelectedForOverwrite As Boolean
        Public Property SelectedFolderInfo As OSFolderInformation
    End Class

    Public Class OSServerErrorException
        Inherits Exception

        Public Sub New(ByVal iMessage As String, ByVal iInner As Exception)
            MyBase.New(iMessage, iInner)
        End Sub
    End Class

    Public Class OSFatalServerMsgException
        Inherits Exception

        Public Sub New(ByVal iMessage As String)
            MyBase.New(iMessage)
        End Sub
    End Class

    Public Interface IOSServicesProvider
        Property B4HANA() As Boolean
        Function OpenObject(ByVal iType As BExObjectType, ByVal iInitialObject As OSObjectInformation, ByVal iFolder As OSFolderInformation, ByVal iTitle As String) As OSOpenResult
        Function SaveObjectAsNew(ByVal iType As BExObjectType, ByVal iObjKey As String, ByVal iText As String, ByVal iFolder As OSFolderInformation, ByVal iTitle As String) As OSSaveAsNewResult
        Sub PostProcessSaveAsNew(ByVal iResult As OSSaveAsNewResult)
        Sub PostProcessSaveAsNew(ByVal iResult As OSSaveAsNewResult, ByRef eMessages As com.sap.bi.et.common.BExMsg.BExMessages)
    End Interface

    Public NotInheritable Class OSServicesFactory

        Private Sub New()
        End Sub

        Public Shared Function GetOpenSaveServicesProvider(ByVal iType As OSDataProvType) As IOSServicesProvider
            Return New OSServicesProvider()
        End Function
    End Class

End Namespace
