' Converts between hyphenated action names such as "pdf-to-word" and enumActionType values through
' one shared dictionary. GetID looks a name up by key, and GetName searches the same table in
' reverse by value. Actions inherits both and adds GetActionName, which only forwards to GetName.
Namespace Processors
    Public Class Functions
        ''' <summary>
        ''' Unknown is -1 and the following members count up from 0, so PdfToWord is 0, OCR is 20
        ''' and OCR2 is 21.
        ''' </summary>
        Enum enumActionType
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

            OCR2
        End Enum
        ''' <summary>
        ''' Each enum value appears under exactly one key, which is what GetName relies on. Unknown
        ''' and OCR2 have no entry, so no name maps to them.
        ''' </summary>
        Private Shared dict As New Dictionary(Of String, enumActionType) From {
            {"pdf-to-word", enumActionType.PdfToWord},
            {"pdf-to-excel", enumActionType.PdfToExcel},
            {"pdf-to-ppt", enumActionType.PdfToPPT},
            {"pdf-to-html", enumActionType.PdfToHtml},
            {"pdf-to-text", enumActionType.PdfToText},
            {"pdf-to-data", enumActionType.PdfToData},
            {"pdf-to-image", enumActionType.PdfToImage},
            {"merge-pdf", enumActionType.MergePdf},
            {"image-to-pdf", enumActionType.ImageToPdf},
            {"split-pdf", enumActionType.SplitPdf},
            {"sign-pdf", enumActionType.SignPdf},
            {"watermark-pdf", enumActionType.WatermarkPdf},
            {"protect-pdf", enumActionType.ProtectPdf},
            {"unlock-pdf", enumActionType.UnlockPdf},
            {"compress-pdf", enumActionType.CompressPdf},
            {"rotate-pdf", enumActionType.RotatePdf},
            {"word-to-pdf", enumActionType.WordToPdf},
            {"excel-to-pdf", enumActionType.ExcelToPdf},
            {"ppt-to-pdf", enumActionType.PPTToPdf},
            {"edit-pdf", enumActionType.EditPdf},
            {"ocr", enumActionType.OCR}
                                                   }

        Public Shared Function GetName(func As enumActionType) As String
            ' ContainsValue and Single each scan every entry. Single throws unless exactly one
            ' entry matches, and the value-per-key layout of dict guarantees one match here.
            If dict.ContainsValue(func) Then
                Return dict.Single(Function(s) s.Value = func).Key
            End If
            ' Reached for values with no entry, e.g. GetName(enumActionType.OCR2) returns
            ' "unknown".
            Return "unknown"
        End Function

        Public Shared Function GetID(name As String) As enumActionType
            ' The dictionary uses the default case-sensitive comparer, so "PDF-TO-WORD" returns
            ' Unknown. A Nothing name makes ContainsKey throw instead.
            If dict.ContainsKey(name) Then
                Return dict(name)
            End If
            Return enumActionType.Unknown
        End Function
    End Class

    ''' <summary>
    ''' Another version's name for Functions: the same list of names, reached as
    ''' Actions.enumActionType and Actions.GetActionName.
    ''' </summary>
    Public Class Actions
        Inherits Functions

        Public Shared Function GetActionName(func As enumActionType) As String
            Return GetName(func)
        End Function
    End Class
End Namespace
