' The stand-in back-end server's part for workbooks the front end keeps itself: the variable
' values a data provider's request carries (REQUEST/VAR, RRX_VAR rows). The template writes them,
' the front end keeps them with the workbook and sends them back when it sets the workbook up
' again on a new session (INIT).
Imports System.Collections.Generic
Imports System.Xml.Linq

Namespace BackendStandIn

    Partial Public Class BackendServer

        ''' <summary>
        ''' The values the workbook holds for the variables of the data provider's query.
        ''' </summary>
        Private Function WriteRequestVariables(ByVal iWorkbook As WorkbookState, ByVal iDp As DataProviderState) As XElement
            Dim lRows As New XElement("VAR")
            For Each lVariable As QueryVariable In iDp.Query.Variables
                Dim lSelections As List(Of Selection) = Nothing
                If Not iWorkbook.VariableValues.TryGetValue(lVariable.Name, lSelections) Then Continue For
                Dim lCha As Characteristic = Model.Characteristics(lVariable.Characteristic)
                For Each lSelection As Selection In lSelections
                    lRows.Add(E("RRX_VAR", E("VNAM", lVariable.Name), E("VARTYP", "1"), E("VPARSEL", "P"), E("SIGN", lSelection.Sign), E("OPT", lSelection.Opt), _
                                E("LOW", lSelection.Low), E("LOW_EXT", lSelection.Low), E("HIGH", lSelection.High), E("HIGH_EXT", lSelection.High), _
                                E("LOWTXT", lCha.TextOf(lSelection.Low)), E("VTXT", lVariable.Text), E("IOBJNM", lCha.Name)))
                Next
            Next
            Return lRows
        End Function

        ''' <summary>
        ''' Takes the values of the RRX_VAR rows of the page's data providers as the workbook's
        ''' variable values, when it has none yet.
        ''' </summary>
        Private Sub ReadRequestVariables(ByVal iWorkbook As WorkbookState, ByVal iPage As XElement)
            If iWorkbook.VariableValues.Count > 0 OrElse iPage.Element("T_DATAPROVIDER") Is Nothing Then Return
            For Each lDefinition As XElement In iPage.Element("T_DATAPROVIDER").Elements("RSR_SX_DATAPROVIDER")
                Dim lRows As XElement = If(lDefinition.Element("REQUEST") Is Nothing, Nothing, lDefinition.Element("REQUEST").Element("VAR"))
                If lRows Is Nothing Then Continue For
                For Each lRow As XElement In lRows.Elements("RRX_VAR")
                    Dim lLow As String = If(Child(lRow, "LOW") <> "", Child(lRow, "LOW"), Child(lRow, "LOW_EXT"))
                    If Child(lRow, "VNAM") = "" OrElse lLow = "" Then Continue For
                    If Not iWorkbook.VariableValues.ContainsKey(Child(lRow, "VNAM")) Then iWorkbook.VariableValues(Child(lRow, "VNAM")) = New List(Of Selection)
                    iWorkbook.VariableValues(Child(lRow, "VNAM")).Add(New Selection With {.Sign = If(Child(lRow, "SIGN") = "", "I", Child(lRow, "SIGN")), _
                                                                                    .Opt = If(Child(lRow, "OPT") = "", "EQ", Child(lRow, "OPT")), .Low = lLow, _
                                                                                    .High = If(Child(lRow, "HIGH") <> "", Child(lRow, "HIGH"), Child(lRow, "HIGH_EXT"))})
                Next
            Next
        End Sub

    End Class

End Namespace
