' Stand-in for Aspose.Cells (Workbook, LoadOptions, WorksheetCollection, Properties.DocumentProperty):
' workbooks (.xls, .xlsx, password-protected too) are opened with NPOI, .xlsx properties read with
' DocumentFormat.OpenXml.
Imports Stubs.Office

Namespace Aspose.Cells

    Public Class LoadOptions
        Public Property Password As String
    End Class

    Public Class WorksheetCollection
        Private ReadOnly m_book As NPOI.SS.UserModel.IWorkbook

        Friend Sub New(book As NPOI.SS.UserModel.IWorkbook)
            m_book = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_book.NumberOfSheets
            End Get
        End Property
    End Class

    Public Class Workbook
        Implements IDisposable
        Private m_book As NPOI.SS.UserModel.IWorkbook

        Public Sub New(file As String)
            Me.New(file, Nothing)
        End Sub

        Public Sub New(file As String, loadOptions As LoadOptions)
            If Not IO.File.Exists(file) Then Throw New FileNotFoundException("File not found: " & file, file)
            Dim password = If(loadOptions Is Nothing, Nothing, loadOptions.Password)
            Dim props As List(Of KeyValuePair(Of String, Object))
            Try
                Dim data = OfficeFile.Decrypt(IO.File.ReadAllBytes(file), password) ' .xlsx; NPOI decrypts .xls
                m_book = NPOI.SS.UserModel.WorkbookFactory.Create(New MemoryStream(data), password, True)
                If OfficeFile.IsZip(data) Then
                    Using x = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(New MemoryStream(data), False)
                        props = OfficeFile.PackageProps(x, x.ExtendedFilePropertiesPart)
                    End Using
                Else
                    props = OfficeFile.OleProps(OfficeFile.Ole(data))
                End If
            Catch ex As PasswordException
                Throw
            Catch ex As Exception When TypeOf ex Is NPOI.EncryptedDocumentException OrElse ex.Message.IndexOf("password", StringComparison.OrdinalIgnoreCase) >= 0
                Throw OfficeFile.PasswordError(password)
            Catch ex As Exception
                Throw OfficeFile.Damaged(ex)
            End Try
            Worksheets = New WorksheetCollection(m_book)
            ' The properties become a plain list read once at load. Aspose.Cells instead gives a
            ' BuiltInDocumentPropertyCollection with named members such as Author and Title, which
            ' can also be changed.
            BuiltInDocumentProperties = props.Select(Function(kv) New Properties.DocumentProperty(kv.Key, kv.Value)).ToList()
        End Sub

        Public ReadOnly Property Worksheets As WorksheetCollection

        ''' <summary>The built-in properties the workbook has (title, author, dates, ...).</summary>
        Public ReadOnly Property BuiltInDocumentProperties As List(Of Properties.DocumentProperty)

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_book IsNot Nothing Then m_book.Close()
            m_book = Nothing
        End Sub

    End Class

End Namespace

Namespace Aspose.Cells.Properties

    Public Class DocumentProperty
        Friend Sub New(name As String, value As Object)
            Me.Name = name : Me.Value = value
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object
    End Class

End Namespace
