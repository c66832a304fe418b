' Holds label settings read once from appSettings, with the field initialisers as defaults;
' Current is a shared instance built when the class is first used. Enum settings are given by
' member name: an empty or missing key keeps the default, while an unknown name makes Enum.Parse
' throw during construction.
Imports System.Configuration
Imports System.Collections.Specialized


Namespace trig.windows
Public Class TWindowsContext
    Public Shared Current As New TWindowsContext

    Public Sub New()
        Dim c As NameValueCollection
        c = ConfigurationManager.AppSettings

        ' A missing key yields Nothing, replacing the String.Empty default.
        m_LabelSuffix = c("trig.Windows.LabelSuffix")
        m_LabelMargin = trig_lib.NInteger(c("trig.Windows.LabelMargin"))

        ' Get enum values from config
        m_LabelLayout = CInt(ParseConfEnumItem(c("trig.Windows.LabelLayout"), GetType(TControlLabelLayout), m_LabelLayout))
        m_LabelAlignment = CInt(ParseConfEnumItem(c("trig.Windows.LabelAlignment"), GetType(TControlLabelAlignment), m_LabelAlignment))

        c = Nothing
    End Sub

    ''' <summary>
    ''' Returns defaultValue for empty or missing text, else the parsed member; matching is
    ''' case-sensitive, e.g. "Top" gives TControlLabelLayout.Top.
    ''' </summary>
    Private Shared Function ParseConfEnumItem(ByVal t As String, ByVal enumType As Type, ByVal defaultValue As Integer)
        If Len(t) = 0 Then
            Return defaultValue
        End If

        Return [Enum].Parse(enumType, t)
    End Function

    Protected m_LabelLayout As TControlLabelLayout = TControlLabelLayout.Left
    Protected m_LabelAlignment As TControlLabelAlignment = TControlLabelAlignment.MiddleLeft
    Protected m_LabelSuffix As String = String.Empty
    Protected m_LabelMargin As Integer = 0

    Public ReadOnly Property LabelLayout() As TControlLabelLayout
        Get
            Return m_LabelLayout
        End Get
    End Property

    Public ReadOnly Property LabelAlignment() As TControlLabelAlignment
        Get
            Return m_LabelAlignment
        End Get
    End Property

    Public ReadOnly Property LabelSuffix() As String
        Get
            Return m_LabelSuffix
        End Get
    End Property

    Public ReadOnly Property LabelMargin() As Integer
        Get
            Return m_LabelMargin
        End Get
    End Property
End Class
End Namespace
