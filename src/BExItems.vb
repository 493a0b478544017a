' Holds the application's items in a name-keyed table and reacts to the application's SET_ITEM and
' REMOVE_ITEM commands. CreateItem resolves RENDER_CLASS in the application's executing assembly,
' creates the item by reflection, lets it set itself up through CreateInternal and stores it,
' adding a suffix to the key when the name is taken. Dispose, Remove and Serialize all go through
' GetEnumerator, which yields a snapshot with GRID items last.
Imports System.Reflection

Imports com.sap.bi.et.analyzer.commondatacontainer

Public Class BExItems
    Implements IEnumerable, IDisposable

#Region " Members "

    ''' <summary>
    ''' Keys are item names, possibly carrying a (n) suffix; Nothing after Dispose.
    ''' </summary>
    Private pDic As IDictionary = New Hashtable

    Private WithEvents pApp As BExApplication = Nothing

#End Region

#Region " Properties "

    Public ReadOnly Property Count() As Integer
        Get
            Return pDic.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal iName As String) As BExItem
        Get
            If pDic.Contains(iName) Then
                Return DirectCast(pDic(iName), BExItem)
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#Region " Constructor "

    Friend Sub New(ByVal iApplication As BExApplication)
        pApp = iApplication
    End Sub

#End Region

#Region " Private Methods "

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' The entry is removed before the item's Delete runs, so a re-entrant call for the same name
    ''' finds nothing; unknown names are ignored.
    ''' </summary>
    Public Sub Delete(ByVal iName As String)
        Dim lItem As BExItem = Item(iName)
        If Not lItem Is Nothing Then
            pDic.Remove(iName)
#If Not libDebug Then
            Try
#End If
            lItem.Delete()
            lItem = Nothing
#If Not libDebug Then
            Catch e As BExItem.DeleteMe
            End Try
#End If
        End If
    End Sub

    ''' <summary>
    ''' Disposes every item before detaching the command handler.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each lItem As BExItem In Me
            lItem.Dispose()
        Next

        RemoveHandler pApp.ProcessCmd, New BExApplication.ProcessCmdEventHandler(AddressOf Me.ProcessCmd)
        pApp = Nothing
        pDic = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Two passes place items whose names start with GRID after all others. Returning an enumerator
    ''' over a copied list lets callers delete items from the table while iterating.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim lList As New ArrayList(Count)

        ' 20090511 grid items always last to enable additional data displayed in charts
        For Each lItem As BExItem In pDic.Values
            If Not lItem.Name.StartsWith("GRID") Then
                lList.Add(lItem)
            End If
        Next
        For Each lItem As BExItem In pDic.Values
            If lItem.Name.StartsWith("GRID") Then
                lList.Add(lItem)
            End If
        Next
        Return lList.GetEnumerator
    End Function

    ''' <summary>
    ''' Returns one more than the highest number found in the keys, or 1 for an empty table. The
    ''' part after the first underscore is tried first, so CHART_3 gives 3. If that fails, the
    ''' search for a second underscore starts two characters past the first, so GRID_X_7 gives 7. A
    ''' key parsed by neither way keeps the previous key's number.
    ''' </summary>
    Public Function GetItemNameNumber() As Integer
        Dim lNumber As Integer = 0
        ' 0 is no reliable result (which sould never happen)

        If pDic Is Nothing Then
            Return 1
        End If

        If pDic.Keys Is Nothing Then
            Return 1
        End If

        Dim lStr As String
        Dim lTmpNumber As Integer
        For Each lStr In pDic.Keys
            Try
                lTmpNumber = CType(lStr.Substring(lStr.IndexOf("_") + 1), Integer)
            Catch lEx As InvalidCastException
                Dim l As Integer = lStr.IndexOf("_")
                l = l + 2
                l = lStr.IndexOf("_", l)
                Try
                    lTmpNumber = CType(lStr.Substring(l + 1), Integer)
                Catch lEx2 As InvalidCastException
                    Trace.WriteLine("BExItems.GetItemNameNumber: 01" + lEx.Message)
                End Try
            End Try

            If lTmpNumber > lNumber Then
                lNumber = lTmpNumber
            End If
        Next

        Return lNumber + 1
    End Function

#End Region

#Region " Internal Methods "

    Friend Sub CreateFromDeSer(ByVal iItems() As BExDeSer_Item)
        If iItems Is Nothing Then
            Exit Sub
        End If

        Dim item As BExDeSer_Item

        For Each item In iItems
            CreateItem(GetParameter(item.Properties))
        Next
    End Sub

    ''' <summary>
    ''' If CreateInternal throws DeleteMe or CreationFailed, a warning is recorded and nothing is
    ''' stored, yet the name is still returned; other failures, including an unknown class, are
    ''' rethrown wrapped.
    ''' </summary>
    Friend Function CreateItem(ByVal iParameter As BExParameter) As String
        Dim lName As String = iParameter("ITEM_NAME", 0)

        ' Wenn loading ist Name bereits vorhanden
#If Not libDebug Then
        Try
#End If

            Dim lClassName As String = iParameter("RENDER_CLASS", 0)
            Dim lAssembly As Assembly = pApp.ExecutingAssembly
            Dim lType As Type = lAssembly.GetType(lClassName)
            Dim lBExItem As BExItem = DirectCast(Activator.CreateInstance(lType), BExItem)
#If Not libDebug Then
            Try
#End If
            lBExItem.CreateInternal(iParameter, pApp)
            ' A taken name becomes base(0), then base(1) and so on: with CHART_1 and CHART_1(0)
            ' present, the key is CHART_1(1). Only the key changes; the item keeps the name it
            ' read.
            If pDic.Contains(lName) Then
                'We have to create a new name
                Dim basisName As String = lName
                Dim i As Int32 = -1
                Do
                    i = i + 1
                    lName = basisName & "(" & i & ")"
                Loop While pDic.Contains(lName)
            End If
            pDic.Add(lName, lBExItem)
#If Libdebug = False Then
            Catch ex As BExItem.DeleteMe

                pApp.Messages.AddRenderMessage("Creation of Item " & iParameter("ITEM_NAME", 0) & " Failed", BExMessage.MessageType.Warning, "BExExcelItem - " & iParameter("ITEM_NAME", 0), "102", "RSR_EXCEL_RUNTIME", True)
            Catch ex As BExItem.CreationFailed

                pApp.Messages.AddRenderMessage("Creation of Item " & iParameter("ITEM_NAME", 0) & " Failed", BExMessage.MessageType.Warning, "BExExcelItem - " & iParameter("ITEM_NAME", 0), "102", "RSR_EXCEL_RUNTIME", True)
            End Try
#End If
#If Not libDebug Then
        Catch ex As Exception
            Throw New Exception("CriticlaProgramError", ex)
        End Try
#End If
        CreateItem = lName
    End Function

    ''' <summary>
    ''' Each property becomes an entry under its name and index, so repeated names such as
    ''' TARGET_DATA_PROVIDER stay apart.
    ''' </summary>
    Friend Shared Function GetParameter(ByVal iItemProp() As BExDeSer_ItemProp) As BExParameter
        Dim lParameter As New BExParameter
        For Each lItemProp As BExDeSer_ItemProp In iItemProp
            lParameter.Add(lItemProp.Name, lItemProp.Index, lItemProp.Value)
        Next
        Return lParameter
    End Function

    ''' <summary>
    ''' Calls Delete on each item in enumeration order, non-GRID items first.
    ''' </summary>
    Friend Sub Remove()
        For Each lItem As BExItem In Me
            lItem.Delete()
        Next
    End Sub

    ''' <summary>
    ''' An item whose Serialize throws DeleteMe is left out outside debug builds.
    ''' </summary>
    Friend Function Serialize() As BExDeSer_Item()
        Dim lItem As BExItem
        Dim lArrayList As New ArrayList
        Dim i As Int32 = 0

        For Each lItem In Me
#If Not libDebug Then
            Try
#End If
            lArrayList.Add(lItem.Serialize)
            i = i + 1
#If Not libDebug Then
            Catch e As BExItem.DeleteMe
            End Try
#End If
        Next

        Return lArrayList.ToArray(GetType(BExDeSer_Item))
    End Function

#End Region

#Region " Event Handler "

    ''' <summary>
    ''' SET_PROPERTIES and other commands are ignored here; each item handles its own.
    ''' </summary>
    Private Sub ProcessCmd(ByVal iParameter As BExParameter) Handles pApp.ProcessCmd
        Select Case iParameter("CMD", 0)
            Case "SET_ITEM"
                CreateItem(iParameter)
            Case "REMOVE_ITEM"
                Delete(iParameter("ITEM_NAME", 0))
        End Select
    End Sub

#End Region
End Class
