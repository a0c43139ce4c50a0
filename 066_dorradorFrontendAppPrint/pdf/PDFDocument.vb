''' <summary>
''' A PDF document built from HTML pages, background and appended documents.
''' </summary>
Public Class PDFDocument
End Class
