' Prints the inherited key/value lines in order, one item per row. Print points the document at
' the named printer, resets MyNextLine and starts the job. PrintPage then runs once per page while
' HasMorePages is True. Each page resumes at MyNextLine and draws until the next item would pass
' the printable height. Items whose key starts with "_image_" (any case) are Base64 images; all
' others are text in MyFont.
Imports System.Drawing.Printing

Public Class DictionaryPrint
    Inherits solvodexDictionaryLines

    Private MyPrinterName As String
    ' The first line of the next page; a print starts from line 0.
    Private MyNextLine As Integer

    Private WithEvents MyPrintDocument As New PrintDocument
    Private ReadOnly MyFont As Font


    Public Sub New(printerName As String, Optional font As Font = Nothing)

        MyPrinterName = printerName
        MyFont = font
        If MyFont Is Nothing Then
            ' This bold Courier New font is used when no font is given.
            MyFont = New Font("Courier New", 8, FontStyle.Bold)
        End If

    End Sub

    Public Sub Print()
        Try
            Logger.Log("Enter")

            MyPrintDocument.PrinterSettings.PrinterName = MyPrinterName
            ' StandardPrintController sends the job without the status dialog that the default
            ' controller shows.
            MyPrintDocument.PrintController = New StandardPrintController()
            ' Resetting here makes a repeated Print start from the first line.
            MyNextLine = 0
            MyPrintDocument.Print()

        Catch ex As Exception
            Throw Logger.LogException_LogOnly(ex, "")
        Finally
            Logger.Log("Exit")
        End Try
    End Sub

    Private Sub MyPrintDocument_PrintPage(sender As Object, e As PrintPageEventArgs) Handles MyPrintDocument.PrintPage
        Dim LeftMargin As Single
        Dim TopMargin As Single

        ' A line that does not fit below the ones already on the page starts the next page.
        For Each line In Me.Skip(MyNextLine)
            If line.Key.ToLower.StartsWith("_image_") Then
                Using image As Image = solvodexCoreF.Base64ToImage(line.Value)
                    ' The TopMargin > 0 test always places the first item on a page, even one
                    ' taller than the page, so printing cannot loop forever. For example, with
                    ' height 1000 and TopMargin 950, a 40-high item fits, but a 60-high one moves
                    ' to the next page.
                    If TopMargin > 0 AndAlso TopMargin + image.Height > e.PageSettings.PrintableArea.Height Then e.HasMorePages = True : Exit For

                    e.Graphics.DrawImage(image, 0, TopMargin)

                    TopMargin += image.Height
                End Using
            Else
                ' The measured height sets how far TopMargin advances for this row.
                Dim LineHeight = e.Graphics.MeasureString(line.Value & " ", MyFont).Height
                If TopMargin > 0 AndAlso TopMargin + LineHeight > e.PageSettings.PrintableArea.Height Then e.HasMorePages = True : Exit For

                e.Graphics.DrawString(line.Value, MyFont, Brushes.Black, LeftMargin, TopMargin)

                TopMargin += LineHeight

            End If
            ' The counter moves on only after an item is drawn, so the item that ended a page
            ' starts the next one.
            MyNextLine += 1
        Next
    End Sub

End Class
