' Holds ImageToPDF's lazily created shared instance, its option enums and its Options class. Each
' property reads a string argument through GetArg with a default, then lowercases and trims it
' before matching. Unknown text falls back to a fixed value rather than failing, so a misspelled
' option silently takes the default.
Imports System.Drawing

Namespace Processors
    Partial Public Class ImageToPDF
        Inherits BaseProcessor
        ''' <summary>
        ''' Declared as Object; Instance converts it back to ImageToPDF on return.
        ''' </summary>
        Shared m_instance As Object = Nothing

        Public Sub New()
        End Sub

        Public Shared ReadOnly Property Instance() As ImageToPDF
            Get
                ' The first access creates the instance, and later calls return that same object.
                If m_instance Is Nothing Then
                    m_instance = New ImageToPDF
                End If
                Return m_instance
            End Get
        End Property


        ''' <summary>
        ''' The explicit numbers are not used by the parsing below, which maps option strings
        ''' straight to members.
        ''' </summary>
        Public Enum enumPosition
            Center = 0
            Top = 1
            Bottom = 2
        End Enum
        Public Enum enumPageSize
            A3 = 0
            A4 = 1
            Letter = 2
        End Enum
        Public Enum enumOrientation
            Portrait = 0
            Landscape = 1
        End Enum
        Public Enum enumOutputFormat
            Separate = 0
            Combine = 1
        End Enum


        Partial Public Class Options
            Inherits FennoTix.Processors.BaseOptions


            Friend ReadOnly Property Position() As ImageToPDF.enumPosition
                Get
                    ' A missing argument or any text other than top or bottom gives Center.
                    Select Case GetArg("position", "center").ToLower.Trim
                        Case "top"
                            Return enumPosition.Top
                        Case "bottom"
                            Return enumPosition.Bottom
                        Case Else
                            Return enumPosition.Center
                    End Select
                End Get
            End Property

            Friend ReadOnly Property BackgroundColor() As Color
                Get
                    ' The argument is a hex colour string defaulting to "#fff", converted to a
                    ' Color by ColorHx16toRGB.
                    Return Zenvitor.CommUtilities.Utils.ColorHx16toRGB(GetArg("background-color", "#fff"))
                End Get
            End Property
            Friend ReadOnly Property BorderColor() As Color
                Get
                    Return Zenvitor.CommUtilities.Utils.ColorHx16toRGB(GetArg("border-color", "#fff"))
                End Get
            End Property
            Friend ReadOnly Property Margin() As Integer
                Get
                    Dim v As String = GetArg("margin", "0")
                    Dim iv As Integer = 0
                    ' A non-integer or negative value gives 0: "12" gives 12, while "-3" and "abc"
                    ' both give 0. Convert applies this value to all four page margins.
                    If Integer.TryParse(v, iv) AndAlso iv >= 0 Then
                        Return iv
                    End If
                    Return 0
                End Get
            End Property
            Friend ReadOnly Property Quality() As Integer
                Get
                    Dim v As String = GetArg("quality", "0")
                    Dim iv As Integer = 0
                    ' Same rule as Margin: a non-integer or negative value gives 0.
                    If Integer.TryParse(v, iv) AndAlso iv >= 0 Then
                        Return iv
                    End If
                    Return 0
                End Get
            End Property
            Friend ReadOnly Property PageSize() As ImageToPDF.enumPageSize
                Get
                    ' Any unrecognised size, such as "a5", falls back to A4.
                    Select Case GetArg("page-size", "a4").ToLower.Trim
                        Case "a3"
                            Return enumPageSize.A3
                        Case "letter"
                            Return enumPageSize.Letter
                        Case Else
                            Return enumPageSize.A4
                    End Select
                End Get
            End Property
            Friend ReadOnly Property Orientation() As ImageToPDF.enumOrientation
                Get
                    Select Case GetArg("orientation", "portrait").ToLower.Trim
                        Case "landscape"
                            Return enumOrientation.Landscape
                        Case Else
                            Return enumOrientation.Portrait
                    End Select
                End Get
            End Property
            Friend ReadOnly Property OutputFormat() As ImageToPDF.enumOutputFormat
                Get
                    ' The default "Combine" lowercases to "combine", so a missing argument means
                    ' Combine; any other text, including "combined", gives Separate.
                    Select Case GetArg("format", "Combine").ToLower.Trim
                        Case "combine"
                            Return enumOutputFormat.Combine
                        Case Else
                            Return enumOutputFormat.Separate
                    End Select
                End Get
            End Property
        End Class

    End Class
End Namespace
