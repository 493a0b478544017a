Option Explicit On
Imports System.Collections
Imports System.Runtime.InteropServices

'**
''H<description>
''List of the dimensions of a request.
''</description>
''<example>
'' Dim request As BExRequest = application!QueryDefinition.Requests("REQUEST_1")
'' Dim dimensions As BExDimensions = request.Dimensions
''</example>
''</H>
'**
<ComClass(BExDimensions.ClassId, BExDimensions.InterfaceId, BExDimensions.EventsId)> _
Public Class BExDimensions
    Implements System.Collections.IEnumerable


#Region "COM GUIDs"
    Public Const ClassId As String = "29151B95-7974-4FA3-BBAB-456B5FF45F5A"
    Public Const InterfaceId As String = "B91240F8-4B1B-4731-A296-51A114666BDE"
    Public Const EventsId As String = "83DD701D-C7B3-4A1C-8B1A-B7D2B2DF5B17"
#End Region

#Region "Private Members"
    Private pRequest As BExRequest
    Private pDic As IDictionary
    Private pStructure1 As BExDimension
    Private pStructure2 As BExDimension
    Private pStructureColumns As BExDimension
    Private pStructureRows As BExDimension
#End Region

#Region "Properties"
    '****
    ''H<description>
    ''returns a sorted collection of all row dimensions.
    ''</description>
    ''</H>
    '****
    Public ReadOnly Property RowDimensions() As System.Collections.IEnumerable
        Get
            Dim temp As BExDimension
            Dim pos As New SortedList
            For Each temp In pDic.Values
                If temp.Axis = BExDimension.BExAxis.Rows Then
                    ' SortedList.Add throws if two row dimensions share a Posit. Values come
                    ' back in ascending Posit order.
                    pos.Add(temp.Posit, temp)
                End If
            Next
            Return pos.Values
        End Get
    End Property

    '****
    ''H<description>
    ''returns a collection of found dimensions.
    ''</description>
    ''<param name="iDataSource">DataSource table</param>
    ''<param name="iKey">column description for the key values</param>
    ''</H>
    '****
    <ComVisible(False)> _
    Public ReadOnly Property DimensionsFromDataSource(ByVal iDataSource As DataTable, ByVal iKey As String) As System.Collections.IEnumerable
        Get
            Dim temp As BExDimension
            Dim result As New ArrayList
            For Each myRow As DataRow In iDataSource.Rows
                ' Each row's iKey column must hold a BExDimension, otherwise CType throws. Row
                ' order is kept in the result.
                temp = CType(myRow(iKey), BExDimension)
                result.Add(temp)
            Next
            Return result
        End Get
    End Property

    '****
    ''H<description>
    ''returns a sorted collection of all column dimensions.
    ''</description>
    ''</H>
    '****
    Public ReadOnly Property ColumnDimensions() As System.Collections.IEnumerable
        Get
            Dim temp As BExDimension
            Dim pos As New SortedList
            For Each temp In pDic.Values
                If temp.Axis = BExDimension.BExAxis.Columns Then
                    ' SortedList.Add throws if two column dimensions share a Posit. Values
                    ' come back in ascending Posit order.
                    pos.Add(temp.Posit, temp)
                End If
            Next
            Return pos.Values
        End Get
    End Property

    '****
    ''H<description>
    ''returns the dimension that contains the keyfigure structure. The key figure structure is not neccessarily the leading structure bey the key figure axis can be choosen.
    ''</description>
    ''</H>
    '****
    Public ReadOnly Property GetKeyfigureDimension() As BExDimension
        Get
            Dim temp As BExDimension
            ' Hashtable order is unspecified, so if several dimensions contain key figures,
            ' which one is returned is not fixed. Returns Nothing when none does.
            For Each temp In pDic.Values
                If temp.ContainsKeyfigure Then
                    Return temp
                End If
            Next
            Return Nothing
        End Get
    End Property

    '****
    ''H<description>
    ''returns the dimension that has the iInfoObject as id.
    ''</description>
    ''</H>
    '****
    Default Public ReadOnly Property Item(ByVal iInfoObject As String) As BExDimension
        Get
            ' The null check is needed because Hashtable rejects a null key. An unknown key
            ' returns Nothing instead of throwing.
            If iInfoObject IsNot Nothing AndAlso pDic.Contains(iInfoObject) Then
                Return CType(pDic(iInfoObject), BExDimension)
            Else
                Return Nothing
            End If
        End Get
    End Property

    '**
    ''H<description>
    ''returns the number of dimensions
    ''</description>
    ''</H>
    '**
    Public ReadOnly Property Count() As Integer
        Get
            Return pDic.Count
        End Get
    End Property

    '**
    ''H<description>
    ''returns the number of structures
    ''</description>
    ''</H>
    '**
    Public ReadOnly Property StructureCount() As Integer
        Get
            ' The result is 0, 1 or 2, one for each structure that was found.
            Dim c As Integer
            If Structure1 IsNot Nothing Then
                c += 1
            End If
            If Structure2 IsNot Nothing Then
                c += 1
            End If
            Return c
        End Get
    End Property

    '**
    ''H<description>
    ''returns the parent request of the dimensions.
    ''</description>
    ''</H>
    '**
    Public ReadOnly Property Request() As BExRequest
        Get
            Return pRequest
        End Get
    End Property

    '**
    ''H<description>
    ''returns the first structure-dimension or Nothing, if the dimension doesn't exists.
    ''</description>
    ''</H>
    '**
    Public ReadOnly Property Structure1() As BExDimension
        Get
            Return pStructure1
        End Get
    End Property

    '**
    ''H<description>
    ''returns the second structure-dimension or Nothing, if the dimension doesn't exists.
    ''</description>
    ''</H>
    '**
    Public ReadOnly Property Structure2() As BExDimension
        Get
            Return pStructure2
        End Get
    End Property

    '**
    ''H<description>
    ''returns the dimension position of the structure which is located on the columns axis. If the structure is not formattable for the current request, a NOTHING will be returned.
    ''</description>
    ''</H>
    '**
    Public ReadOnly Property StructureColumns() As BExDimension
        Get
            Return pStructureColumns
        End Get
    End Property

    '**
    ''H<description>
    ''returns the dimension position of the structure which is located on the rows axis. If the structure is not formattable for the current request, a NOTHING will be returned.
    ''</description>
    ''</H>
    '**
    Public ReadOnly Property StructureRows() As BExDimension
        Get
            Return pStructureRows
        End Get
    End Property

#End Region

    '****
    ''H<description>
    ''creates a new dimensions list by the containing request
    ''</description>
    ''<param name="iRequest">containing request</param>
    ''</H>
    '****
    Friend Sub New(ByVal iRequest As BExRequest)
        pRequest = iRequest
        pDic = New Hashtable
    End Sub

    '****
    ''H<description>
    ''Creates all dimensions from deserialisation structures
    ''</description>
    ''<param name="iDim">BExDeSer_Dim</param>
    ''<param name="iAtr">BExDeSer_Atr</param>
    ''<param name="iCon">BExDeSer_Con</param>
    ''<param name="iFac">BExDeSer_Fac</param>
    ''<param name="iMem">BExDeSer_Mem</param>
    ''<param name="iState">BExDeSer_State</param>
    ''</H>
    '****
    Friend Sub CreateFromDeSer(ByVal iDim() As BExDeSer_Dim, ByVal iAtr() As BExDeSer_Atr, ByVal iCon() As BExDeSer_Con, ByVal iFac() As BExDeSer_Fac, ByVal iMem() As BExDeSer_Mem, ByVal iState As BExDeSer_State)
        Dim iDimTmp As BExDimension
        Dim iDeSerDim As BExDeSer_Dim
        ' Replaces the dictionary and clears all structure fields, so a repeated load does not
        ' mix in dimensions from an earlier one.
        pDic = New Hashtable
        pStructure1 = Nothing
        pStructure2 = Nothing
        pStructureColumns = Nothing
        pStructureRows = Nothing
        For Each myDeSerDim As BExDeSer_Dim In iDim
            iDimTmp = New BExDimension(pRequest)
            iDeSerDim = myDeSerDim
            iDimTmp.CreateFromDeSer(iDeSerDim, iAtr, iCon, iFac, iMem, myDeSerDim.HRYS, myDeSerDim.HRY_TYPES)
            ' Hashtable.Add throws on a second dimension with the same InfoObject, so info
            ' object names in iDim must be unique.
            pDic.Add(iDimTmp.InfoObject, iDimTmp)
            If iDimTmp.IsStructure Then
                ' Without a named first structure, the first structure in iDim order becomes
                ' Structure1 and each later one overwrites Structure2. With a name, only the
                ' matching structure becomes Structure1 and every other structure lands in
                ' Structure2.
                If iState.STRUC1_IOBJNM Is Nothing Then
                    If pStructure1 Is Nothing Then
                        pStructure1 = iDimTmp
                    Else
                        pStructure2 = iDimTmp
                    End If

                Else
                    If iDimTmp.InfoObject = iState.STRUC1_IOBJNM Then
                        pStructure1 = iDimTmp
                    Else
                        pStructure2 = iDimTmp
                    End If
                End If
            End If
        Next
        ' This branch reads pStructure1.Axis, so a formattable request must have yielded a
        ' first structure in the loop above. Whichever structure is not on the columns axis is
        ' taken as the rows structure.
        If pRequest.IsFormattable Then
            If pStructure1.Axis = BExDimension.BExAxis.Columns Then
                pStructureColumns = pStructure1
                pStructureRows = pStructure2
            Else
                pStructureColumns = pStructure2
                pStructureRows = pStructure1
            End If
        End If
    End Sub

    '****
    ''H<description>
    ''Switches the dimensions on BEx BComp.
    ''</description>
    ''<param name="iInfoObject1">first info object</param>
    ''<param name="iInfoObject2">second info object</param>
    ''</H>
    '****
    <ComVisible(True)> _
    Public Sub Exchange(ByVal iInfoObject1 As String, ByVal iInfoObject2 As String)
        Dim iParam As New BExParameter()
        ' Checked before the command is built; if it throws, nothing is sent.
        pRequest.DataProvider.Application.ThrowServerStateNeeded()
        iParam.Add(BExConstants.PN_WORKBOOK_NAME, pRequest.DataProvider.Application.Name)
        iParam.Add(BExConstants.PN_DATA_PROVIDER, pRequest.DataProvider.Name)
        iParam.Add(BExConstants.PN_CMD, BExConstants.PV_EXCHANGE)
        ' Indices 1 and 2 pair the two info objects to be exchanged.
        iParam.Add(BExConstants.PN_IOBJNM, 1, iInfoObject1)
        iParam.Add(BExConstants.PN_IOBJNM, 2, iInfoObject2)
        iParam.Add(BExConstants.PN_WORKBOOK_NAME, pRequest.DataProvider.Application.Name)
        pRequest.DataProvider.Application.Process(iParam)
    End Sub

#Region "IEnumerable Member"

    ''' <summary>
    ''' ComClass gives GetEnumerator the COM enumerator id -4, which lets COM clients use For Each
    ''' on this object.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Dim temp As BExDimension
        Dim result As New SortedList(pDic.Count)
        For Each temp In pDic.Values
            ' The key sorts by text, then by info object. Appending the InfoObject, which is
            ' unique in pDic, keeps dimensions with equal text apart.
            result.Add(temp.Text & "|" & temp.InfoObject, temp)
        Next
        Return result.Values.GetEnumerator
    End Function

#End Region

    ''' <summary>
    ''' Serializes dimensions
    ''' </summary>
    ''' <param name="iOnlyResult">only result?</param>
    ''' <returns>serialized dimensions</returns>
    Friend Function Serialize(ByVal iOnlyResult As Boolean) As BExDeSer_Dim()
        ' Sized to Count; with no dimensions the upper bound is -1, which gives an empty
        ' array. Entries follow the enumerator's text order, not dictionary order.
        Dim myResult(Me.Count - 1) As BExDeSer_Dim
        Dim myDimension As BExDimension

        Dim i As Integer
        For Each myDimension In Me
            myResult(i) = myDimension.Serialize(iOnlyResult)
            i += 1
        Next

        Return myResult
    End Function

    '****
    ''H<description>
    ''Set the navigation state of a request.
    ''</description>
    ''<param name="iRowDimensions">list of info objects with the order of the row dimensions</param>
    ''<param name="iColumnDimensions">list of info objects with the order of the column dimensions</param>
    ''<param name="iSlicerDimensions">list of info objects with the order of the slicer dimensions</param>
    ''<param name="iAll">reset before modifying</param>
    ''</H>
    '****
    <ComVisible(True)> _
    Public Sub SetNavigationState(ByVal iRowDimensions As System.Collections.IEnumerable, _
                                  ByVal iColumnDimensions As System.Collections.IEnumerable, _
                                  ByVal iSlicerDimensions As System.Collections.IEnumerable, _
                                  Optional ByVal iAll As Boolean = True)

        Dim myParameter As New BExParameter()
        Dim myTempAll As String
        Dim myCounter As Integer = 0
        Dim myPosition As Integer
        Dim myTempObject

        ' "X" asks for a reset before the lists are applied; an empty string modifies the
        ' current state.
        If iAll Then
            myTempAll = "X"
        Else
            myTempAll = ""
        End If
        myParameter.Add(BExConstants.PN_ALL, myTempAll)

        ' A list passed as Nothing is skipped and adds no entries. Each entry is sent as its
        ' ToString value, so plain info object names or objects that render as them are
        ' expected.
        If Not iRowDimensions Is Nothing Then
            ' myCounter runs on across all three lists while myPosition restarts for each
            ' axis. Example: rows A, B and columns C give indices 1, 2, 3 with positions 1, 2,
            ' 1.
            For Each myTempObject In iRowDimensions
                myPosition += 1
                myCounter += 1
                myParameter.Add(BExConstants.PN_IOBJNM, myCounter, myTempObject.ToString())
                ' Axis codes sent are "Y" for rows, "X" for columns and a single blank for the
                ' slicer.
                myParameter.Add(BExConstants.PN_AXIS, myCounter, "Y")
                myParameter.Add(BExConstants.PN_POSITION, myCounter, myPosition.ToString)
            Next
        End If

        myPosition = 0
        If Not iColumnDimensions Is Nothing Then
            For Each myTempObject In iColumnDimensions
                myPosition += 1
                myCounter += 1
                myParameter.Add(BExConstants.PN_IOBJNM, myCounter, myTempObject.ToString())
                myParameter.Add(BExConstants.PN_AXIS, myCounter, "X")
                myParameter.Add(BExConstants.PN_POSITION, myCounter, myPosition.ToString)
            Next
        End If

        myPosition = 0
        If Not iSlicerDimensions Is Nothing Then
            For Each myTempObject In iSlicerDimensions
                myPosition += 1
                myCounter += 1
                myParameter.Add(BExConstants.PN_IOBJNM, myCounter, myTempObject.ToString())
                myParameter.Add(BExConstants.PN_AXIS, myCounter, " ")
                myParameter.Add(BExConstants.PN_POSITION, myCounter, myPosition.ToString)
            Next
        End If

        myParameter.Add(BExConstants.PN_CMD, BExConstants.PV_SET_NAV_STATE)
        myParameter.Add(BExConstants.PN_DATA_PROVIDER, pRequest.DataProvider.Name)
        myParameter.Add(BExConstants.PN_WORKBOOK_NAME, pRequest.DataProvider.Application.Name)
        pRequest.DataProvider.Application.Process(myParameter)
    End Sub

    '****
    ''H<description>
    ''Switches the axes (rows and columns).
    ''</description>
    ''</H>
    '****
    <ComVisible(True)> _
    Public Sub SwitchAxes()
        Dim iParam As New BExParameter()
        pRequest.DataProvider.Application.ThrowServerStateNeeded()
        iParam.Add(BExConstants.PN_WORKBOOK_NAME, pRequest.DataProvider.Application.Name)
        iParam.Add(BExConstants.PN_DATA_PROVIDER, pRequest.DataProvider.Name)
        iParam.Add(BExConstants.PN_CMD, BExConstants.PV_SWITCH_AXES)
        pRequest.DataProvider.Application.Process(iParam)
    End Sub

End Class
