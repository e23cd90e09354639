Namespace Processors
    ''' <summary>
    ''' Plain holder for PDF document metadata. It does no validation or conversion of the values it
    ''' stores.
    ''' </summary>
    Public Class PdfFileInfo
        ''' <summary>
        ''' Eight private fields back eight read-write properties one to one, so every value set
        ''' through a property comes back unchanged from its getter, and no property reads or writes
        ''' any field but its own.
        ''' </summary>
        Private _Title As String
        Private _Author As String
        Private _Subject As String
        Private _Keywords As String
        Private _Creator As String
        Private _Producer As String
        ''' <summary>
        ''' Unset dates stay at Date.MinValue and unset strings stay Nothing, so callers must tell
        ''' "not set" apart from real values.
        ''' </summary>
        Private _CreationDate As Date
        Private _ModificationDate As Date
        ''' <summary>
        ''' The setter stores Nothing and an empty string as given, so the two stay distinct when
        ''' read back.
        ''' </summary>
        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal value As String)
                _Title = value
            End Set
        End Property
        Public Property Author() As String
            Get
                Return _Author
            End Get
            Set(ByVal value As String)
                _Author = value
            End Set
        End Property
        Public Property Subject() As String
            Get
                Return _Subject
            End Get
            Set(ByVal value As String)
                _Subject = value
            End Set
        End Property
        ''' <summary>
        ''' Keywords is held as one string, and any separators inside it are kept as given rather
        ''' than split into parts.
        ''' </summary>
        Public Property Keywords() As String
            Get
                Return _Keywords
            End Get
            Set(ByVal value As String)
                _Keywords = value
            End Set
        End Property
        Public Property Creator() As String
            Get
                Return _Creator
            End Get
            Set(ByVal value As String)
                _Creator = value
            End Set
        End Property
        Public Property Producer() As String
            Get
                Return _Producer
            End Get
            Set(ByVal value As String)
                _Producer = value
            End Set
        End Property
        ''' <summary>
        ''' The stored Date keeps the Kind of the assigned value, so local and UTC times pass
        ''' through without conversion.
        ''' </summary>
        Public Property CreationDate() As Date
            Get
                Return _CreationDate
            End Get
            Set(ByVal value As Date)
                _CreationDate = value
            End Set
        End Property
        ''' <summary>
        ''' Neither date setter reads the other field, so ModificationDate may be earlier or later
        ''' than CreationDate, whichever the caller assigns.
        ''' </summary>
        Public Property ModificationDate() As Date
            Get
                Return _ModificationDate
            End Get
            Set(ByVal value As Date)
                _ModificationDate = value
            End Set
        End Property
    End Class
End Namespace
