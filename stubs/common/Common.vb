' Stand-in for the outside common assembly of the front end (ids, compression, registry access,
' the performance trace, object types and message lists), which cannot be had here. Only the
' members the library calls; each does its work for real.

Namespace com.sap.bi.et.common

    Public NotInheritable Class BExGUID

        Private Const cDigits As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A new unique id of 25 characters: the 128 bits of a new Guid in base 36.
        ''' </summary>
        Public Shared Function GetGuid25() As String
            Dim lValue As New System.Numerics.BigInteger(Guid.NewGuid().ToByteArray().Concat(New Byte() {0}).ToArray())
            Dim lText As New StringBuilder
            For i As Integer = 1 To 25
                Dim lDigit As System.Numerics.BigInteger
                lValue = System.Numerics.BigInteger.DivRem(lValue, 36, lDigit)
                lText.Insert(0, cDigits(CInt(lDigit)))
            Next
            Return lText.ToString()
        End Function
    End Class

    ''' <summary>
    ''' Compresses text for local storage: deflate of the UTF-8 bytes, written as Base64.
    ''' </summary>
    Public NotInheritable Class BExCompression

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property SupportsCompression() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Shared Function Compress(ByVal iText As String, ByVal iOptions As Object) As String
            Dim lBytes As Byte() = Encoding.UTF8.GetBytes(iText)
            Using lTarget As New MemoryStream
                Using lDeflate As New DeflateStream(lTarget, CompressionMode.Compress, True)
                    lDeflate.Write(lBytes, 0, lBytes.Length)
                End Using
                Return Convert.ToBase64String(lTarget.ToArray())
            End Using
        End Function

        ''' <summary>
        ''' Throws FormatException for text that is not Base64, so not compressed. Of compressed
        ''' data that is damaged or cut short it returns what reads before the damage, as the
        ''' caller's own check of the workbook's XML then finds it corrupted.
        ''' </summary>
        Public Shared Function DeCompress(ByVal iText As String, ByVal iOptions As Object) As String
            Dim lBytes As Byte() = Convert.FromBase64String(iText.Trim())
            Using lTarget As New MemoryStream
                Try
                    Using lDeflate As New DeflateStream(New MemoryStream(lBytes), CompressionMode.Decompress)
                        lDeflate.CopyTo(lTarget)
                    End Using
                Catch ex As IOException
                End Try
                Return Encoding.UTF8.GetString(lTarget.ToArray())
            End Using
        End Function
    End Class

    Public NotInheritable Class BExRegistryServices

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The value iKey under the current user's front-end key of iSection (the key that
        ''' BExUtil.GetRegistryValue reads for the section "Analyzer"), else iDefault.
        ''' </summary>
        Public Shared Function RegistryGet(ByVal iSection As String, ByVal iKey As String, ByVal iDefault As String) As String
            Try
                Using lKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\SAP\BEx\" & iSection, False)
                    If lKey IsNot Nothing AndAlso lKey.GetValue(iKey) IsNot Nothing Then
                        Return lKey.GetValue(iKey).ToString()
                    End If
                End Using
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine("BExRegistryServices.RegistryGet: " & ex.Message)
            End Try
            Return iDefault
        End Function
    End Class

    Public NotInheritable Class BExTracePerformanceLog

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Writes one line to the trace listeners: time, level, class, method, context and state.
        ''' </summary>
        Public Shared Sub TraceLogging(ByVal iClassName As String, ByVal iMethod As String, ByVal iContext As String, ByVal iState As String, ByVal iLevel As Integer)
            System.Diagnostics.Trace.WriteLine(String.Format("{0:HH:mm:ss.fff};{1};{2};{3};{4};{5}", DateTime.Now, iLevel, iClassName, iMethod, iContext, iState), "Performance")
        End Sub
    End Class

End Namespace

Namespace com.sap.bi.et.common.BExObjects

    Public Enum BExObjectType
        Workbook
        Query
        QueryView
        View
        InfoProvider
        Infoset
        Function_Plann
        Sequence
    End Enum

End Namespace

Namespace com.sap.bi.et.common.BExMsg

    ''' <summary>
    ''' The texts of the messages a service gave back.
    ''' </summary>
    Public Class BExMessages
        Inherits System.Collections.Generic.List(Of String)
    End Class

End Namespace
