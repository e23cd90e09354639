' Stand-in for Aspose.Cells (Workbook, LoadOptions, WorksheetCollection and
' Properties.DocumentProperty): workbooks (.xls, .xlsx, password-protected too) are opened with NPOI.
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
            If file Is Nothing Then Throw New ArgumentNullException("file")
            If Not IO.File.Exists(file) Then Throw New FileNotFoundException("File not found: " & file, file)
            Dim password = If(loadOptions Is Nothing, Nothing, loadOptions.Password)
            Try
                m_book = NPOI.SS.UserModel.WorkbookFactory.Create(file, If(String.IsNullOrEmpty(password), Nothing, password), True)
            Catch ex As Exception When TypeOf ex Is NPOI.EncryptedDocumentException OrElse ex.Message.IndexOf("password", StringComparison.OrdinalIgnoreCase) >= 0
                Throw If(String.IsNullOrEmpty(password), OfficeFile.PasswordMissing(), New PasswordException("The password is incorrect."))
            Catch ex As Exception
                Throw OfficeFile.Damaged(ex)
            End Try
            Worksheets = New WorksheetCollection(m_book)
            Dim props As List(Of KeyValuePair(Of String, Object))
            If TypeOf m_book Is NPOI.HSSF.UserModel.HSSFWorkbook Then
                Dim h = DirectCast(m_book, NPOI.HSSF.UserModel.HSSFWorkbook)
                props = OfficeFile.OleProps(h.SummaryInformation, h.DocumentSummaryInformation)
            Else
                Dim x = DirectCast(m_book, NPOI.XSSF.UserModel.XSSFWorkbook).GetProperties()
                Dim c = x.CoreProperties, e = x.ExtendedProperties.GetUnderlyingProperties()
                props = New List(Of KeyValuePair(Of String, Object))
                OfficeFile.AddProp(props, "Title", c.Title)
                OfficeFile.AddProp(props, "Subject", c.Subject)
                OfficeFile.AddProp(props, "Author", c.Creator)
                OfficeFile.AddProp(props, "Keywords", c.Keywords)
                OfficeFile.AddProp(props, "Comments", c.Description)
                OfficeFile.AddProp(props, "Category", c.Category)
                OfficeFile.AddProp(props, "ContentStatus", c.ContentStatus)
                OfficeFile.AddProp(props, "LastSavedBy", c.LastModifiedByUser)
                OfficeFile.AddProp(props, "RevisionNumber", c.Revision)
                OfficeFile.AddProp(props, "CreatedTime", c.Created)
                OfficeFile.AddProp(props, "LastSavedTime", c.Modified)
                OfficeFile.AddProp(props, "LastPrinted", c.LastPrinted)
                OfficeFile.AddProp(props, "Company", e.Company)
                OfficeFile.AddProp(props, "Manager", e.Manager)
                OfficeFile.AddProp(props, "NameOfApplication", e.Application)
            End If
            BuiltInDocumentProperties = props.Select(Function(kv) New Properties.DocumentProperty(kv.Key, kv.Value)).ToList()
        End Sub

        Public ReadOnly Property Worksheets As WorksheetCollection

        ''' <summary>Built-in properties the workbook has (title, author, dates, ...).</summary>
        Public ReadOnly Property BuiltInDocumentProperties As List(Of Properties.DocumentProperty)

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_book IsNot Nothing Then m_book.Close()
            m_book = Nothing
        End Sub

    End Class

End Namespace

Namespace Aspose.Cells.Properties

    Public Class DocumentProperty
        Sub New(name As String, value As Object)
            Me.Name = name : Me.Value = value
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object
    End Class

End Namespace
