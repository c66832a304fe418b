' Describes one column as a designer component: header text, mapping index and name, data type,
' format string, width, visibility, tag, font and text alignment, stored for the controls that
' hold the column. The name falls back to the designer site's name when none is set. Text
' alignment also drives a cached StringFormat, exposed within the assembly. That format is created
' when first needed and is kept in step with the alignment.
Imports System.Data
Imports System.ComponentModel
Imports System.Drawing.Design

Namespace trig.windows
    ''' <summary>
    ''' Kept out of the designer's component tray.
    ''' </summary>
    <DesignTimeVisible(False)>
    Public Class TColumn
        Inherits Component
        '------------------------------------------------------------------------------------
        ' ctor
        '------------------------------------------------------------------------------------
        Public Sub New()
            MyBase.New()
        End Sub

        '------------------------------------------------------------------------------------
        ' Name => for Grid controls Columns
        '         for Tree   controls Branches
        '------------------------------------------------------------------------------------
        Public Const DefaultWidth As Integer = 100
        ''' <summary>
        ''' Explicit name; when it is empty, Name falls back to the site name.
        ''' </summary>
        Private m_Name As String = String.Empty
        <Browsable(False)>
        Public Overloads Property Name As String
            Get
                ' Len of Nothing is 0, so an unset name also falls through to the site name, and
                ' then to an empty string.
                If Len(m_Name) Then
                    Return m_Name
                End If
                Dim si As ISite = Me.Site
                If si IsNot Nothing Then
                    Return si.Name
                End If
                Return String.Empty
            End Get
            Set(value As String)
                m_Name = value
            End Set
        End Property
        '------------------------------------------------------------------------------------
        ' Variables
        '------------------------------------------------------------------------------------
        Protected m_MappingIndex As Integer = 0
        ''' <summary>
        ''' Protected fields let derived column types read the stored settings directly;
        ''' m_StringFormat and m_Font start as Nothing.
        ''' </summary>
        Protected m_MappingName As String = String.Empty
        Protected m_HeaderText As String = String.Empty
        ''' <summary>
        ''' Starts at DefaultWidth (100), matching the DefaultValue on Width, so the designer does
        ''' not persist an unchanged width.
        ''' </summary>
        Protected m_Width As Integer = DefaultWidth
        Protected m_Visible As Boolean = True
        Protected m_DataType As DbType = DbType.String
        Protected m_TextFormatString As String = String.Empty
        Protected m_Tag As Object
        Protected m_StringFormat As System.Drawing.StringFormat
        Protected m_TextAlign As ContentAlignment = ContentAlignment.MiddleLeft
        Protected m_Font As Font

        <DefaultValue("")>
        Public Property Text As String
            Get
                Return m_HeaderText
            End Get
            Set(value As String)
                m_HeaderText = value
            End Set
        End Property
        '------------------------------------------------------------------------------------
        ' Value
        '------------------------------------------------------------------------------------
        <DefaultValue(0)>
        Public Property MappingIndex As Integer
            Get
                Return m_MappingIndex
            End Get
            Set(value As Integer)
                m_MappingIndex = value
            End Set
        End Property
        '------------------------------------------------------------------------------------
        ' ValueMember
        '------------------------------------------------------------------------------------
        <DefaultValue("")>
        Public Property MappingName As String
            Get
                Return m_MappingName
            End Get
            Set(value As String)
                m_MappingName = value
            End Set
        End Property
        '------------------------------------------------------------------------------------
        ' TexFormatString
        '------------------------------------------------------------------------------------
        <DefaultValue("")>
        Public Property TextFormatString As String
            Get
                Return m_TextFormatString
            End Get
            Set(value As String)
                m_TextFormatString = value
            End Set
        End Property
        '------------------------------------------------------------------------------------
        ' DataType
        '------------------------------------------------------------------------------------
        <DefaultValue(GetType(DbType), "String")>
        Public Property DataType As DbType
            Get
                Return m_DataType
            End Get
            Set(value As DbType)
                m_DataType = value
            End Set
        End Property
        '------------------------------------------------------------------------------------
        ' Width
        '------------------------------------------------------------------------------------
        <DefaultValue(DefaultWidth)>
        Public Overridable Property Width As Integer
            Get
                Return m_Width
            End Get
            Set(value As Integer)
                m_Width = value
            End Set
        End Property
        '------------------------------------------------------------------------------------
        ' Visible
        '------------------------------------------------------------------------------------
        <DefaultValue(True)>
        Public Overridable Property Visible As Boolean
            Get
                Return m_Visible
            End Get
            Set(value As Boolean)
                m_Visible = value
            End Set
        End Property
        '------------------------------------------------------------------------------------
        ' Tag
        '------------------------------------------------------------------------------------
        Public Property Tag As Object
            Get
                Return m_Tag
            End Get
            Set(value As Object)
                m_Tag = value
            End Set
        End Property
        ''' <summary>
        ''' Tag has no DefaultValue, so by the designer's ShouldSerialize convention this method
        ''' decides: Tag is persisted only when set.
        ''' </summary>
        Public Function ShouldSerializeTag() As Boolean
            Return (m_Tag IsNot Nothing)
        End Function
        '------------------------------------------------------------------------------------
        ' Font
        '------------------------------------------------------------------------------------
        Public Property Font As Font
            Get
                Return m_Font
            End Get
            Set(value As Font)
                m_Font = value
            End Set
        End Property
        ''' <summary>
        ''' Likewise, Font is persisted only when one has been assigned.
        ''' </summary>
        Public Function ShouldSerializeFont() As Boolean
            Return (m_Font IsNot Nothing)
        End Function
        '------------------------------------------------------------------------------------
        ' Alignment
        '------------------------------------------------------------------------------------
        <DefaultValue(GetType(ContentAlignment), "MiddleLeft")>
        Public Property TextAlign As ContentAlignment
            Get
                Return m_TextAlign
            End Get
            Set(value As ContentAlignment)
                ' Goes through SetStringFormatAlign, so the cached StringFormat follows the new
                ' alignment.
                SetStringFormatAlign(value)
            End Set
        End Property

        '------------------------------------------------------------------------
        ' string format
        '------------------------------------------------------------------------
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Friend ReadOnly Property StringFormat As StringFormat
            Get
                ' Built on first use from a copy of the generic default format, then aligned to
                ' the current TextAlign.
                If (m_StringFormat Is Nothing) Then
                    m_StringFormat = New StringFormat(System.Drawing.StringFormat.GenericDefault)
                    TDrawing.SetStringFormatContentAlignment(m_StringFormat, m_TextAlign)
                End If
                Return m_StringFormat
            End Get
        End Property
        ''' <summary>
        ''' Stores a new alignment and updates the cached format, creating the format if needed, so
        ''' the format never lags behind m_TextAlign.
        ''' </summary>
        Friend Sub SetStringFormatAlign(ByVal ta As ContentAlignment)
            ' An unchanged alignment leaves everything as it is; the getter builds the format
            ' later when it is needed.
            If ta = m_TextAlign Then Exit Sub
            m_TextAlign = ta
            If (m_StringFormat Is Nothing) Then
                m_StringFormat = New StringFormat(System.Drawing.StringFormat.GenericDefault)
            End If
            TDrawing.SetStringFormatContentAlignment(m_StringFormat, ta)
        End Sub

    End Class

End Namespace
