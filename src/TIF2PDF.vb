Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.codec

Public Class TIF2PDF
	' Writes the TIF's pages into a PDF of the same name; returns the PDF's name.
	Public Shared Function TIFstartTIF2PDF(tifFile As String) As String
		Dim pdfFile = Path.ChangeExtension(tifFile, ".pdf")
		Dim tif As New RandomAccessFileOrArray(tifFile)
		Using output As New FileStream(pdfFile, FileMode.Create)
			Dim document As New Document()
			PdfWriter.GetInstance(document, output)
			' TIFF pages count from 1. Each becomes one PDF page exactly the size of its image,
			' placed at the lower-left corner.
			For page = 1 To TiffImage.GetNumberOfPages(tif)
				Dim image = TiffImage.GetTiffImage(tif, page)
				image.SetAbsolutePosition(0, 0)
				document.SetPageSize(New Rectangle(image.Width, image.Height))
				' The size must be set before Open or NewPage, because iText applies it to the
				' next page started.
				If page = 1 Then document.Open() Else document.NewPage()
				document.Add(image)
			Next
			document.Close()
		End Using
		tif.Close()
		Return pdfFile
	End Function
End Class
