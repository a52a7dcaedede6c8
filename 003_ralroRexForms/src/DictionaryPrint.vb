Imports System.Drawing.Printing

''' <summary>
''' Prints each key/value line to a named printer; keys starting with "_image_", in any case, mark
''' image lines.
''' </summary>
Public Class DictionaryPrint
    Inherits solvodexDictionaryLines

    Private MyPrinterName As String

    Private WithEvents MyPrintDocument As New PrintDocument
    Private ReadOnly MyFont As Font


    Public Sub New(printerName As String, Optional font As Font = Nothing)

        MyPrinterName = printerName
        MyFont = font
        If MyFont Is Nothing Then
            MyFont = New Font("Courier New", 8, FontStyle.Bold)
        End If

    End Sub

    Public Sub Print()
        Try
            Logger.Log("Enter")

            MyPrintDocument.PrinterSettings.PrinterName = MyPrinterName
            ' StandardPrintController prints without the progress dialog.
            MyPrintDocument.PrintController = New StandardPrintController()
            MyPrintDocument.Print()

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Private Sub MyPrintDocument_PrintPage(sender As Object, e As PrintPageEventArgs) Handles MyPrintDocument.PrintPage
        ' Both start at 0, so output begins at the graphics origin.
        Dim LeftMargin As Single
        Dim TopMargin As Single

        For Each line In Me
            If line.Key.ToLower.StartsWith("_image_") Then
                Using image As Image = solvodexCoreF.Base64ToImage(line.Value)


                    ' Images are always drawn at x = 0, not LeftMargin.
                    e.Graphics.DrawImage(image, 0, TopMargin)

                    TopMargin += image.Height
                End Using
            Else

                e.Graphics.DrawString(line.Value, MyFont, Brushes.Black, LeftMargin, TopMargin)

                ' The appended space keeps an empty value one line high.
                TopMargin += e.Graphics.MeasureString(line.Value & " ", MyFont).Height

            End If
        Next
    End Sub

End Class
