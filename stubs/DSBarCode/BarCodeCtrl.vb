' Stand-in for the outside DSBarCode barcode control, with only the members that clsReport calls:
' it draws a real Code 128 barcode through ZXing.Net.
Imports System.Drawing
Imports ZXing

Public Class BarCodeCtrl
    ''' <summary>The width in pixels when AutoSize is off.</summary>
    Private Const FixedWidth As Integer = 300

    Public BarCode As String = ""
    Public ShowFooter As Boolean
    Public BarCodeHeight As Integer = 100
    Public AutoSize As Boolean

    ''' <summary>
    ''' Draws BarCode, BarCodeHeight high, with its text under the bars when ShowFooter; AutoSize
    ''' takes the narrowest width the code allows, else FixedWidth.
    ''' </summary>
    Public Function getimage() As Image
        Dim writer As New BarcodeWriter With {.Format = BarcodeFormat.CODE_128}
        writer.Options.Height = BarCodeHeight
        writer.Options.Width = If(AutoSize, 0, FixedWidth)
        writer.Options.PureBarcode = Not ShowFooter
        Return writer.Write(BarCode)
    End Function
End Class
