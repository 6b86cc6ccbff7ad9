Imports System.IO
Imports DAL

Partial Public Class WordInterop

    ''' <summary>
    ''' Puts the document's EAN-13 barcode (its DocID) into the merged document as a picture.
    ''' </summary>
    Private Sub InsertBarcode(document As Microsoft.Office.Interop.Word.Document, docId As Long)
        Dim barcodeFile = Path.Combine(FileUtils.GetSpecialDir(FileUtils.SpecialDir.TempStorage, "WordMerge"), $"Barcode{docId}.png")
        Using barcode = GenerateBarcode(docId)
            barcode.Save(barcodeFile, Drawing.Imaging.ImageFormat.Png)
        End Using
        document.InlineShapes.AddPicture(barcodeFile)
        File.Delete(barcodeFile)
    End Sub

End Class
