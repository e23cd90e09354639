Namespace Processors
    Public Class Functions
        Enum FunctionNames
            ''' <summary>
            ''' Members after Unknown count up from 0, so inserting one renumbers every later tool
            ''' ID.
            ''' </summary>
            Unknown = -1
            PdfToWord

            PdfToPPT

            PdfToExcel

            PdfToHtml

            PdfToText

            PdfToData

            PdfToImage

            MergePdf

            ImageToPdf

            SplitPdf

            SignPdf

            WatermarkPdf

            ProtectPdf

            UnlockPdf

            CompressPdf

            RotatePdf

            WordToPdf

            ExcelToPdf

            PPTToPdf

            EditPdf

            OCR
        End Enum
        Private Shared dict As New Dictionary(Of String, FunctionNames) From {
            {"pdf-to-word", FunctionNames.PdfToWord},
            {"pdf-to-excel", FunctionNames.PdfToExcel},
            {"pdf-to-ppt", FunctionNames.PdfToPPT},
            {"pdf-to-html", FunctionNames.PdfToHtml},
            {"pdf-to-text", FunctionNames.PdfToText},
            {"pdf-to-data", FunctionNames.PdfToData},
            {"pdf-to-image", FunctionNames.PdfToImage},
            {"merge-pdf", FunctionNames.MergePdf},
            {"image-to-pdf", FunctionNames.ImageToPdf},
            {"split-pdf", FunctionNames.SplitPdf},
            {"sign-pdf", FunctionNames.SignPdf},
            {"watermark-pdf", FunctionNames.WatermarkPdf},
            {"protect-pdf", FunctionNames.ProtectPdf},
            {"unlock-pdf", FunctionNames.UnlockPdf},
            {"compress-pdf", FunctionNames.CompressPdf},
            {"rotate-pdf", FunctionNames.RotatePdf},
            {"word-to-pdf", FunctionNames.WordToPdf},
            {"excel-to-pdf", FunctionNames.ExcelToPdf},
            {"ppt-to-pdf", FunctionNames.PPTToPdf},
            {"edit-pdf", FunctionNames.EditPdf},
            {"ocr", FunctionNames.OCR}
                                                   }

        ''' <summary>
        ''' Unknown, or any tool without a key, returns "unknown"; both ContainsValue and Single
        ''' scan every entry.
        ''' </summary>
        Public Shared Function GetName(func As FunctionNames) As String
            If dict.ContainsValue(func) Then
                ' Single throws if two keys share this value, so each tool must appear only once
                ' in dict.
                Dim key = dict.Single(Function(s) s.Value = func).Key
                Return key
            End If
            Return "unknown"
        End Function

        ''' <summary>
        ''' Key matching is case-sensitive, so "Merge-PDF" returns Unknown; a Nothing name throws
        ''' ArgumentNullException.
        ''' </summary>
        Public Shared Function GetID(name As String) As FunctionNames
            If dict.ContainsKey(name) Then
                Return dict(name)
            End If
            Return FunctionNames.Unknown
        End Function
    End Class
End Namespace
