Option Explicit On

Imports com.sap.bi.et.Communication.RSR_XLS_RFC

''' <summary>
''' The formats of the result: each one applies a format to a range of grid cells, with X and Y
''' counted from 1 as in the grid lines. New planning lines take the formats of the reference
''' row or column.
''' </summary>
Public Class BExFormats
    Implements IEnumerable

    Private pFormats As New ArrayList

    Friend Sub New()
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return pFormats.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return pFormats.GetEnumerator()
    End Function

    ''' <summary>
    ''' Ranges beyond the grid size are left out.
    ''' </summary>
    Friend Sub CreateFromDeSerAbap(ByVal iRanges As RRX_RANGESTable, ByVal iMaxX As Integer, ByVal iMaxY As Integer)
        For Each lRange As RRX_RANGES In iRanges
            Add(lRange.X1, lRange.Y1, lRange.X2, lRange.Y2, lRange.Content, lRange.Vbformat, iMaxX, iMaxY)
        Next
    End Sub

    Friend Sub CreateFromDeSer(ByVal iRanges As BExDeSer_Ranges(), ByVal iMaxX As Integer, ByVal iMaxY As Integer)
        For Each lRange As BExDeSer_Ranges In iRanges
            Add(lRange.X1, lRange.Y1, lRange.X2, lRange.Y2, lRange.CONTENT, lRange.VBFORMAT, iMaxX, iMaxY)
        Next
    End Sub

    Private Sub Add(ByVal iX1 As Integer, ByVal iY1 As Integer, ByVal iX2 As Integer, ByVal iY2 As Integer, ByVal iContent As String, ByVal iVbFormat As String, ByVal iMaxX As Integer, ByVal iMaxY As Integer)
        If iX1 > iMaxX OrElse iY1 > iMaxY Then
            Return
        End If
        pFormats.Add(New BExFormat(iX1, iY1, Math.Min(iX2, iMaxX), Math.Min(iY2, iMaxY), iContent, iVbFormat))
    End Sub

    ''' <summary>
    ''' iColumns and iRows are the grid size before the change, iRefRow the grid's reference row
    ''' (counted from 1, as the grid's RefRow and RefColumn are).
    ''' </summary>
    Friend Sub AppendRows(ByVal iNumber As Integer, ByVal iColumns As Integer, ByVal iRows As Integer, ByVal iRefRow As Integer)
        InsertRows(iRows, iNumber, iColumns, iRows, iRefRow)
    End Sub

    ''' <summary>
    ''' Rows from the 0-based iPos on move down by iNumber; the formats of the reference row are
    ''' copied onto the new rows.
    ''' </summary>
    Friend Sub InsertRows(ByVal iPos As Integer, ByVal iNumber As Integer, ByVal iColumns As Integer, ByVal iRows As Integer, ByVal iRefRow As Integer)
        Dim lCopies As New ArrayList
        For Each lFormat As BExFormat In pFormats
            If lFormat.Y1 <= iRefRow AndAlso iRefRow <= lFormat.Y2 Then
                lCopies.Add(New BExFormat(lFormat.X1, iPos + 1, lFormat.X2, iPos + iNumber, lFormat.Content, lFormat.VBFormat))
            End If
            If lFormat.Y1 > iPos Then
                lFormat.Move(0, iNumber)
            ElseIf lFormat.Y2 > iPos Then
                lFormat.Grow(0, iNumber)
            End If
        Next
        pFormats.AddRange(lCopies)
    End Sub

    Friend Sub AppendColumns(ByVal iNumber As Integer, ByVal iColumns As Integer, ByVal iRows As Integer, ByVal iRefColumn As Integer)
        InsertColumns(iColumns, iNumber, iColumns, iRows, iRefColumn)
    End Sub

    ''' <summary>
    ''' Columns from the 0-based iPos on move right by iNumber; the formats of the reference
    ''' column are copied onto the new columns.
    ''' </summary>
    Friend Sub InsertColumns(ByVal iPos As Integer, ByVal iNumber As Integer, ByVal iColumns As Integer, ByVal iRows As Integer, ByVal iRefColumn As Integer)
        Dim lCopies As New ArrayList
        For Each lFormat As BExFormat In pFormats
            If lFormat.X1 <= iRefColumn AndAlso iRefColumn <= lFormat.X2 Then
                lCopies.Add(New BExFormat(iPos + 1, lFormat.Y1, iPos + iNumber, lFormat.Y2, lFormat.Content, lFormat.VBFormat))
            End If
            If lFormat.X1 > iPos Then
                lFormat.Move(iNumber, 0)
            ElseIf lFormat.X2 > iPos Then
                lFormat.Grow(iNumber, 0)
            End If
        Next
        pFormats.AddRange(lCopies)
    End Sub

End Class

''' <summary>
''' One format: Content names what the range holds, VBFormat the number format to show it with.
''' </summary>
Public Class BExFormat

    Private pX1 As Integer
    Private pY1 As Integer
    Private pX2 As Integer
    Private pY2 As Integer
    Private pContent As String
    Private pVBFormat As String

    Friend Sub New(ByVal iX1 As Integer, ByVal iY1 As Integer, ByVal iX2 As Integer, ByVal iY2 As Integer, ByVal iContent As String, ByVal iVBFormat As String)
        pX1 = iX1
        pY1 = iY1
        pX2 = iX2
        pY2 = iY2
        pContent = iContent
        pVBFormat = iVBFormat
    End Sub

    Public ReadOnly Property X1() As Integer
        Get
            Return pX1
        End Get
    End Property

    Public ReadOnly Property Y1() As Integer
        Get
            Return pY1
        End Get
    End Property

    Public ReadOnly Property X2() As Integer
        Get
            Return pX2
        End Get
    End Property

    Public ReadOnly Property Y2() As Integer
        Get
            Return pY2
        End Get
    End Property

    Public ReadOnly Property Content() As String
        Get
            Return pContent
        End Get
    End Property

    Public ReadOnly Property VBFormat() As String
        Get
            Return pVBFormat
        End Get
    End Property

    Friend Sub Move(ByVal iX As Integer, ByVal iY As Integer)
        pX1 += iX
        pX2 += iX
        pY1 += iY
        pY2 += iY
    End Sub

    Friend Sub Grow(ByVal iX As Integer, ByVal iY As Integer)
        pX2 += iX
        pY2 += iY
    End Sub

    Friend Function Serialize() As BExDeSer_Ranges
        Dim lRange As New BExDeSer_Ranges
        lRange.X1 = pX1
        lRange.Y1 = pY1
        lRange.X2 = pX2
        lRange.Y2 = pY2
        lRange.CONTENT = pContent
        lRange.VBFORMAT = pVBFormat
        Return lRange
    End Function

End Class
