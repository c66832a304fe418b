Option Strict Off
Option Explicit On 

Imports System.Collections.Generic
Imports System.Data
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Design
Imports trig.windows
Imports System.ComponentModel
Imports trig


Namespace trig.windows
    ''' <summary>
    ''' rappresenta la colonna della griglia
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.DesignTimeVisible(False)> _
    Public Class TGridColumn
        Inherits TColumn


#Region "Definizione tipi"
        ''' <summary>
        ''' costanti che rappresentano la visibilita' del button in cella
        ''' </summary>
        ''' <remarks></remarks>
        Enum ButtonVisibility
            Never
            Always
            WhenFocused
        End Enum

        ''' <summary>
        ''' costanti che rappresentano i due tipi di colonna ammessi
        ''' </summary>
        ''' <remarks></remarks>
        Enum ColumnType
            ''' <summary>
            ''' colonna contentente un testo edit-abile
            ''' </summary>
            ''' <remarks></remarks>
            Text = 1

            ''' <summary>
            ''' colonna contentente un checkbox (per il momento triStato)
            ''' </summary>
            ''' <remarks></remarks>
            Checkbox = 2

        End Enum


        ''' <summary>
        ''' indica se mostrare o meno il bordo destro delle colonne
        ''' </summary>
        ''' <remarks></remarks>
        Enum ColumnBorderVisibility
            ''' <summary>
            ''' dipende dalle opzioni della grid
            ''' </summary>
            ''' <remarks></remarks>
            Auto

            ''' <summary>
            ''' sempre mostrato
            ''' </summary>
            ''' <remarks></remarks>
            Show

            ''' <summary>
            ''' mai visibile
            ''' </summary>
            ''' <remarks></remarks>
            Hide
        End Enum

        ''' <summary>
        ''' modalita' di ordinamento della colonna
        ''' </summary>
        ''' <remarks></remarks>

        Enum ColumnSortMethod
            ''' <summary>
            ''' determina automaticamente la modalita' in funzione del tipo
            ''' </summary>
            ''' <remarks></remarks>
            NotSet
            ''' <summary>
            ''' il valore puo' essere confrontato direttamente
            ''' </summary>
            ''' <remarks></remarks>
            Value

            ''' <summary>
            ''' si deve usare il valore testuale (utile per i valori di tipo lookup)
            ''' </summary>
            ''' <remarks></remarks>
            [Text]
        End Enum

#End Region

#Region "Inizializzazione"


        Public Sub New()
            m_Type = ColumnType.Text
        End Sub

        Public Sub New(ByVal colType As ColumnType)
            m_Type = colType
        End Sub

        Public Sub New(ByVal headerText As String, ByVal mappingIndex As Integer, ByVal mappingName As String, ByVal colType As ColumnType, ByVal colWidth As Integer)
            m_HeaderText = headerText
            m_MappingIndex = mappingIndex
            m_MappingName = mappingName
            m_Type = colType
            ' Goes through the Width property, so a negative width turns on auto-size. No grid is
            ' attached yet, so no layout or notification follows.
            Width = colWidth
        End Sub

        Public Sub New(ByVal headerText As String, ByVal mappingName As String, ByVal colType As ColumnType, ByVal colWidth As Integer)
            ' Columns built without an index get mapping index 0.
            Me.New(headerText, 0, mappingName, colType, colWidth)
        End Sub

        Public Sub New(ByVal headerText As String, ByVal mappingIndex As Integer, ByVal mappingName As String, ByVal colWidth As Integer)
            m_HeaderText = headerText
            m_MappingIndex = mappingIndex
            m_MappingName = mappingName
            ' The type stays Text from the field initialiser.
            Width = colWidth
        End Sub
        Public Sub New(ByVal headerText As String, ByVal mappingName As String, ByVal colWidth As Integer)
            Me.New(headerText, 0, mappingName, colWidth)
        End Sub

#End Region

#Region "Membri privati"
        Private m_ListValues As ICollection = Nothing
        Private m_Grid As TGrid ' ref a griglia associata (soltanto una)
        Private m_ReadOnly As Boolean = False '  colonna readonly (non editabile)
        Private m_Selectable As Boolean = True ' colonna selezionabile
        Private m_Autosize As Boolean = False  ' larghezza auto-sizing
        ''' <summary>
        ''' ColumnType has no zero member, so the field is set to Text explicitly. Otherwise it
        ''' would hold the enum's invalid default of 0.
        ''' </summary>
        Private m_Type As ColumnType = ColumnType.Text ' tipo di colonna
        Protected m_BooleanTrueCode As String = String.Empty ' stringa che verra' scritta nel database se si e' scelto di visualizzare un check
        Protected m_BooleanFalseCode As String = String.Empty ' stringa che verra' scritta nel database se e'stato messo un tag nel check
        Private m_DefaultValue As Object ' valore che verra' messo automaticamente se viene inserito un nuovo record nella griglia
        Private m_InputTextMaxLength As Integer = 0 ' numer di caratteri massimo che possono essere inseriti nel campo
        Private m_InputTextCharacterCasing As CharacterCasing = CharacterCasing.Normal ' indica se rendere il testo minuscolo o maiuscolo
        Private m_ButtonVisibility As ButtonVisibility = ButtonVisibility.Never '   
        Private m_ButtonStyle As TDrawing.CustomButtons = TDrawing.CustomButtons.Combo 'tipo bottone da visualizzare nella grid
        Private m_HeaderSelected As Boolean = False 'selezione dell'header di colonna
        Private m_EditControl As ITGridEditControl 'controllo editing riservato alla colonna
        Private m_EditOnEnter As Boolean = False 'imposta l'editing automatico appena si entra nella cella colonna
        Private m_Sortable As Boolean = True ' permette l'ordinamento della colonna
        Private m_SortOrder As Integer = 0 'posizione colonna in ordinamento
        Private m_SortMethod As ColumnSortMethod = ColumnSortMethod.NotSet ' metodo di ordinamento utilizzato
        ''' <summary>
        ''' Created with this column as owner; the headers are disposed together with the column.
        ''' </summary>
        Private m_GroupHeaders As New TGridGroupHeaderList(Me) 'raggruppamento di colonne
        Private m_LeftBorderVisibility As ColumnBorderVisibility = ColumnBorderVisibility.Auto ' visibilita' del bordo sinistro
        Private m_RightBorderVisibility As ColumnBorderVisibility = ColumnBorderVisibility.Auto 'visibilita' del bordo destro
        Private m_BackColor As Color = Color.Empty ' colore dello sfondo delle celle di questa colonna
        Private m_AltBackColor As Color = Color.Empty ' colore dello sfondo delle righe modulo 2 di questa colonna
#End Region

#Region "Collegamento a Griglia"
        ''' <summary>
        ''' setta la grid alla quale appartiene questa colonna
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub SetGrid(ByVal parentGrid As TGrid, ByVal removeFromGrid As Boolean)
            ' Being re-added to the grid the column already belongs to is a no-op. This stops the
            ' column from being removed from the same list it is about to join. Any other owning
            ' grid first loses the column from its Columns list, which also notifies that grid.
            If removeFromGrid And Not m_Grid Is Nothing Then
                If m_Grid Is parentGrid Then Exit Sub
                m_Grid.Columns.Remove(Me)
            End If
            ' Passing removeFromGrid False only drops the reference. Clear uses this because it
            ' has already emptied the list itself.
            m_Grid = parentGrid
        End Sub

        Private Sub TGridColumn_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
            ' Disposes every group header owned by this column, starting from the last.
            For t As Integer = m_GroupHeaders.Count - 1 To 0 Step -1
                m_GroupHeaders(t).Dispose()
            Next
        End Sub
#End Region

#Region "Proprieta'"
        ''' <summary>
        ''' setta il tipo di colonna
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub SetColumnType(ByVal value As ColumnType)
            ' Overridable so that subclasses can react to a type change. The grid is laid out
            ' again afterwards.
            m_Type = value
            Layout()
        End Sub

        ''' <summary>
        ''' refresh della grid che gestisce la colonna
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub Refresh()
            If Not (m_Grid Is Nothing) Then
                m_Grid.Refresh()
            End If
        End Sub

        ''' <summary>
        ''' forza il layout della griglia
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub Layout()
            If Not (m_Grid Is Nothing) Then
                m_Grid.ResetGridLayout(False)
            End If
        End Sub

        ' griglia di appartenenza
        <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
        Public ReadOnly Property Grid() As TGrid
            Get
                Grid = m_Grid
            End Get
        End Property

        ''' <summary>
        ''' indice corrente
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Browsable(False)> _
          Public ReadOnly Property Index() As Integer
            Get
                If m_Grid Is Nothing Then
                    Return -1
                Else
                    ' Linear search of the grid's Columns list; the result is -1 when the column
                    ' is not attached to a grid.
                    Return m_Grid.Columns.IndexOf(Me)
                End If
            End Get
        End Property


        ''' <summary>
        '''aggiunge (se presente) i texti dei gruppi incolonnati
        ''' </summary>
        ''' <param name="separator"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetFullText(ByVal separator As String) As String
            ' Walks leftwards from this column. A group header on a column "start" positions to
            ' the left covers this column when its Colspan is greater than start. Example: this
            ' column is at index 2 and the column at index 1 has a header "A" with Colspan 2;
            ' since 2 > 1, the result is "A / " followed by this column's text. An empty separator
            ' falls back to " / ". On any exception the error is logged and only Text is returned.
            Try
                If Len(separator) = 0 Then separator = " / "
                Dim s As New System.Text.StringBuilder
                s.Append(Text)
                Dim colIndex As Integer = Index
                Dim start As Integer = 0
                Dim t As Integer
                Dim gruppoGHeader As Integer = 0
                Dim colImpostaCorrente As TGridColumn = Me
                Dim curghead As TGridGroupHeader

                Do While True
                    If Not colImpostaCorrente.m_GroupHeaders Is Nothing Then
                        ' gruppoGHeader only grows, so after a header level has matched, columns
                        ' further left are searched only from the next level up. The loop bounds
                        ' are fixed on entry, so an increment inside the loop does not change the
                        ' current column's range.
                        For t = gruppoGHeader To colImpostaCorrente.m_GroupHeaders.Count - 1
                            curghead = colImpostaCorrente.m_GroupHeaders(t)
                            If curghead.Colspan > start Then
                                ' Inserting at position 0 puts headers found further left, and at
                                ' higher levels, in front. The separator goes in before the text
                                ' so that it ends up after it.
                                s.Insert(0, separator) ' add a separatore
                                s.Insert(0, curghead.Text) ' add testo del gruppo
                                gruppoGHeader += 1
                            End If
                        Next
                    End If

                    start = start + 1
                    colIndex = colIndex - 1
                    ' A column with no grid has Index -1, so the loop stops after its own headers
                    ' and never reads m_Grid.
                    If colIndex < 0 Then Exit Do
                    colImpostaCorrente = m_Grid.Columns(colIndex)
                Loop
                Return s.ToString
            Catch ex As Exception
                TLog.LogWrite(ex)
                Return Text
            End Try

        End Function

        ''' Returns the left boundary of the column relative to the left edge of the TreeGrid.
        Public ReadOnly Property Left() As Integer
            Get
                If m_Grid Is Nothing Then
                    Return 0
                Else
                    ' Measured on the grid's AllColumns list; a column with no grid reports 0.
                    Return m_Grid.AllColumns.GetColumnLeft(Me)
                End If
            End Get
        End Property

        ' tipo colonna
        <DefaultValue(GetType(ColumnType), "Text")> _
        Public Property Type() As ColumnType
            Get
                Return m_Type
            End Get
            Set(ByVal Value As ColumnType)
                ' Setting the current type again does nothing and skips the layout.
                If m_Type = Value Then Exit Property
                SetColumnType(Value)
            End Set
        End Property


        ' proprieta' Selectable
        <DefaultValue(True)> _
       Public Property Selectable() As Boolean
            Get
                Return m_Selectable
            End Get
            Set(ByVal Value As Boolean)
                m_Selectable = Value
            End Set
        End Property

        ' proprieta' ReadOnly
        <DefaultValue(False)> _
        Public Property [ReadOnly]() As Boolean
            Get
                Return m_ReadOnly
            End Get
            Set(ByVal Value As Boolean)
                m_ReadOnly = Value
            End Set
        End Property

        ' proprieta' Visible
        <DefaultValue(True)> _
        Public Overrides Property Visible() As Boolean
            Get
                Return m_Visible
            End Get
            Set(ByVal Value As Boolean)
                ' Visibility changes always lay out the grid again, even when the value is the
                ' same.
                m_Visible = Value
                Layout()
            End Set
        End Property

        ' max lunghezza testo per le colonne testo
        <DefaultValue(0)> _
        Public Property InputTextMaxLength() As Integer
            Get
                Return m_InputTextMaxLength
            End Get
            Set(ByVal Value As Integer)
                m_InputTextMaxLength = Value
            End Set
        End Property

        ' maiuscolo/minuscolo per le colonne testo
        <DefaultValue(GetType(CharacterCasing), "Normal")> _
        Public Property InputTextCharacterCasing() As CharacterCasing
            Get
                Return m_InputTextCharacterCasing
            End Get
            Set(ByVal Value As CharacterCasing)
                m_InputTextCharacterCasing = Value
            End Set
        End Property

        ' Stringa che verra' scritta nel database se si e' scelto di visualizzare un check
        ' ed esso e' stato messo
        <DefaultValue("")> _
        Public Property TBooleanTrueCode() As String
            Get
                Return m_BooleanTrueCode
            End Get
            Set(ByVal Value As String)
                m_BooleanTrueCode = Value
            End Set
        End Property

        ' Stringa che verra' scritta nel database se si e' scelto di visualizzare un check
        ' ed esso e'stato tolto
        <DefaultValue("")> _
        Public Property TBooleanFalseCode() As String
            Get
                Return m_BooleanFalseCode
            End Get
            Set(ByVal Value As String)
                m_BooleanFalseCode = Value
            End Set
        End Property

        ' proprieta' Autosize
        <DefaultValue(False)> _
        Public Property Autosize() As Boolean
            Get
                Return m_Autosize
            End Get
            Set(ByVal Value As Boolean)
                If m_Autosize = Value Then Exit Property
                m_Autosize = Value
                Layout()
            End Set
        End Property


        ' larghezza della colonna
        <DefaultValue(DefaultWidth)> _
        Public Overrides Property Width() As Integer
            Get
                Return m_Width
            End Get
            Set(ByVal Value As Integer)
                ' A negative width means auto-size. The stored width becomes 0 and Autosize is
                ' switched on, and Autosize lays out again only if it actually changed.
                If Value < 0 Then
                    m_Width = 0
                    Autosize = True
                Else
                    ' An unchanged width returns here, so neither a layout nor a width
                    ' notification is sent.
                    If MyBase.Width = Value Then Exit Property
                    m_Width = Value
                    Layout()
                End If
                ' The grid is told about every accepted change, including the negative, auto-size
                ' case.
                If Not m_Grid Is Nothing Then m_Grid.NotifyColumnWidthChanged(Me)
            End Set
        End Property

        ' default value
        Public Property DefaultValue() As Object
            Get
                Return m_DefaultValue
            End Get
            Set(ByVal Value As Object)
                m_DefaultValue = Value
            End Set
        End Property

        ' default value
        Public Function ShouldSerializeDefaultValue() As Boolean
            ' Used by the designer: the default value is written only when one is set.
            Return Not (m_DefaultValue Is Nothing)
        End Function

        ''' <summary>
        '''  visibilita' del bottone in cella
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        <DefaultValue(GetType(ButtonVisibility), "Never")> _
        Public Property ShowButton() As ButtonVisibility
            Get
                Return m_ButtonVisibility
            End Get
            Set(ByVal Value As ButtonVisibility)
                m_ButtonVisibility = Value
            End Set
        End Property

        ''' <summary>
        ''' tipo del bottone visualizzato
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        <DefaultValue(GetType(TDrawing.CustomButtons), "Combo")> _
        Public Property ButtonStyle() As TDrawing.CustomButtons
            Get
                Return m_ButtonStyle
            End Get
            Set(ByVal value As TDrawing.CustomButtons)
                m_ButtonStyle = value
            End Set
        End Property


        ''' <summary>
        ''' proprieta' header selezionato
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        <DefaultValue(False)> _
        Public Property HeaderSelected() As Boolean
            Get
                Return m_HeaderSelected
            End Get
            Set(ByVal Value As Boolean)
                m_HeaderSelected = Value
            End Set
        End Property


        ''' edit control riservato a questa colonna
        Public Overridable ReadOnly Property EditControl() As ITGridEditControl
            Get
                ' With no dedicated control, checkbox columns get no editor, and text columns
                ' share the grid's default text editor. A column not attached to a grid gets
                ' Nothing.
                If m_EditControl Is Nothing Then
                    If m_Type = ColumnType.Checkbox Then Return Nothing
                    If m_Grid Is Nothing Then Return Nothing
                    Return m_Grid.DefaultTextEditControl
                Else
                    Return m_EditControl
                End If
            End Get
        End Property

        ''' imposta il controllo relativo a questa colonna
        Public Function SetEditControl(ByVal c As ITGridEditControl) As Boolean
            ' Nothing is always accepted and clears the dedicated control. Any other control must
            ' report the same grid as this column. A control from another grid is refused with
            ' False, and the current control is kept.
            If c Is Nothing Then
                m_EditControl = c
                Return True
            Else
                If c.Grid Is m_Grid Then
                    m_EditControl = c
                    Return True
                Else
                    Return False
                End If
            End If
        End Function


        ''' abilita l'editing automatico
        <DefaultValue(False)> _
        Public Property EditOnEnter() As Boolean
            Get
                Return m_EditOnEnter
            End Get
            Set(ByVal Value As Boolean)
                m_EditOnEnter = Value
            End Set
        End Property

        ''' colore dello sfondo delle celle di questa colonna
        Public Property CellBackColor() As Color
            Get
                Return m_BackColor
            End Get
            Set(ByVal Value As Color)
                m_BackColor = Value
            End Set
        End Property

        Public Function ShouldSerializeCellBackColor() As Boolean
            ' Color.Empty means no column-specific colour, so only set colours are serialised.
            Return m_BackColor <> Color.Empty
        End Function

        ''' colore dello sfondo delle celle pari di questa colonna
        Public Property CellAltBackColor() As Color
            Get
                Return m_AltBackColor
            End Get
            Set(ByVal Value As Color)
                m_AltBackColor = Value
            End Set
        End Property

        Public Function ShouldSerializeCellAltBackColor() As Boolean
            Return m_AltBackColor <> Color.Empty
        End Function

        ' proprieta' Sortable
        <DefaultValue(True)> _
        Public Property Sortable() As Boolean
            Get
                Return m_Sortable
            End Get
            Set(ByVal Value As Boolean)
                m_Sortable = Value
            End Set
        End Property

        ''' <summary>
        ''' ordinale per la posizione di ordinamento
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        <DefaultValue(0)> _
        Public Property SortOrder() As Integer
            Get
                Return m_SortOrder
            End Get
            Set(ByVal Value As Integer)
                m_SortOrder = Value
            End Set
        End Property

        ''' <summary>
        ''' definisce se l'ordinamento avviene in funzione al valore o al testo
        ''' (utile nei lookup)
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        <DefaultValue(GetType(ColumnSortMethod), "NotSet")> _
        Public Property SortMethod() As ColumnSortMethod
            Get
                Return m_SortMethod
            End Get
            Set(ByVal value As ColumnSortMethod)
                m_SortMethod = value
            End Set
        End Property

        ' raggruppamento di colonne
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content), _
         Editor(GetType(System.ComponentModel.Design.CollectionEditor), GetType(System.Drawing.Design.UITypeEditor))> _
       Public ReadOnly Property GroupHeaders() As TGridGroupHeaderList
            Get
                Return m_GroupHeaders
            End Get
        End Property

        ''' <summary>
        ''' visibilita del bordo sinistro
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        <DefaultValue(GetType(ColumnBorderVisibility), "Auto")> _
        Public Property ShowLeftBorder() As ColumnBorderVisibility
            Get
                Return m_LeftBorderVisibility
            End Get
            Set(ByVal Value As ColumnBorderVisibility)
                m_LeftBorderVisibility = Value
                ' Border changes only repaint the grid; the column layout is left unchanged.
                Me.Refresh()
            End Set
        End Property


        ''' <summary>
        ''' visibilita del bordo destro
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        <DefaultValue(GetType(ColumnBorderVisibility), "Auto")> _
        Public Property ShowRightBorder() As ColumnBorderVisibility
            Get
                Return m_RightBorderVisibility
            End Get
            Set(ByVal Value As ColumnBorderVisibility)
                m_RightBorderVisibility = Value
                Me.Refresh()
            End Set
        End Property

#End Region

        ''' scrive la colonna su xml
        Protected Overridable Sub WriteToXml(ByVal xw As TXmlTextWriter)
            xw.WriteAttributeString("text", Text)
            ' fullText is written only when the column has group headers. Each header is then
            ' written as a GroupHeader child element with its text and colspan.
            If Me.GroupHeaders.Count > 0 Then xw.WriteAttributeString("fullText", GetFullText(" / "))
            xw.WriteAttributeString("visible", Visible)
            xw.WriteAttributeString("width", Width)
            xw.WriteAttributeString("mappingName", MappingName)
            xw.WriteAttributeString("mappingIndex", MappingIndex)
            For Each gh As TGridGroupHeader In Me.m_GroupHeaders
                xw.WriteStartElement("GroupHeader")
                xw.WriteAttributeString("text", gh.Text)
                xw.WriteAttributeString("colSpan", gh.Colspan)
                xw.WriteEndElement()
            Next
        End Sub

        Friend Sub WriteToXmlInternal(ByVal xw As TXmlTextWriter)
            ' Friend entry point so that code inside the assembly can reach the protected,
            ' overridable writer.
            WriteToXml(xw)
        End Sub

#Region "Proprieta' protected (per l'objectwrapper)"
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> _
        Public Property ListValues() As ICollection
            Get
                Return m_ListValues
            End Get
            Set(ByVal value As ICollection)
                m_ListValues = value
            End Set
        End Property

#End Region


       
    End Class

    Public Class TGridColumnList
        Implements IList
        Private m_Grid As TGrid
        Private m_Columns As New ArrayList
        Private m_NotifyChanges As Boolean = True
        Friend Sub New(ByVal grid As TGrid)
            m_Grid = grid
        End Sub

        ' notifica che la collection cambiata
        Private Sub NotifyChange()
            ' Nothing is sent while AddRange is running, or when the list has no grid.
            If Me.m_NotifyChanges AndAlso Not Me.m_Grid Is Nothing Then
                m_Grid.ColumnListChanged(Me)
            End If
        End Sub

        ''' <summary>
        ''' Replaces the contents directly, the prv items first and then the user items. Columns are
        ''' not attached to the grid, and no notification is sent.
        ''' </summary>
        Friend Sub InitPrivateList(ByVal prv As ICollection, ByVal user As ICollection)
            m_Columns.Clear()
            If Not (prv Is Nothing) Then m_Columns.AddRange(prv)
            If Not (user Is Nothing) Then m_Columns.AddRange(user)
        End Sub


        ''' aggiunge una colonna
        Public Function Add(ByVal [column] As TGridColumn) As Integer
            ' A column already present keeps its position, and no change notification is sent for
            ' it.
            Dim x As Integer = m_Columns.IndexOf([column])
            If x >= 0 Then Return x ' gia presente
            ' Attaching first removes the column from any other grid's list.
            [column].SetGrid(Me.m_Grid, True)
            Add = m_Columns.Add([column])
            NotifyChange()
        End Function


        ''' aggiunge una lista di colonne
        Public Sub AddRange(ByVal list As ICollection)
            Try
                ' Notifications are held back while adding and sent once at the end. Finally
                ' restores the flag even when an item is not a TGridColumn and the cast throws. In
                ' that case the closing notification is not reached.
                m_NotifyChanges = False
                For Each col As TGridColumn In list
                    Me.Add(col)
                Next
            Finally
                Me.m_NotifyChanges = True
            End Try
            Me.NotifyChange()
        End Sub


        Public Function AddNewColumn(ByVal headerText As String, Optional ByVal mappingIndex As Integer = 0, Optional ByVal mappingName As String = Nothing, Optional ByVal type As TGridColumn.ColumnType = TGridColumn.ColumnType.Text, Optional ByVal width As Integer = TColumn.DefaultWidth) As TGridColumn
            Dim col As New TGridColumn(headerText, mappingIndex, mappingName, type, width)
            Add(col)
            AddNewColumn = col
        End Function

        Public Function AddNewColumn(ByVal headerText As String, ByVal mappingName As String, ByVal type As TGridColumn.ColumnType, ByVal width As Integer) As TGridColumn
            AddNewColumn = AddNewColumn(headerText, 0, mappingName, type, width)
        End Function

        Public Function AddNewColumn(ByVal headerText As String, ByVal width As Integer) As TGridColumn
            AddNewColumn = AddNewColumn(headerText, 0, Nothing, TGridColumn.ColumnType.Text, width)
        End Function


        ''' inserisce una colonna
        Public Sub Insert(ByVal index As Integer, ByVal [column] As TGridColumn)
            ' A column that is already present is ignored silently, with no error and no
            ' notification.
            If m_Columns.IndexOf([column]) >= 0 Then Exit Sub ' gia presente
            [column].SetGrid(m_Grid, True)
            m_Columns.Insert(index, [column])
            NotifyChange()

        End Sub

        ''' numero colonne
        Public ReadOnly Property Count() As Integer Implements ICollection.Count
            Get
                Count = m_Columns.Count
            End Get
        End Property


        ''' ripulisce la lista
        Public Sub Clear() Implements IList.Clear
            ' Any edit in progress is aborted before the columns go away. This needs the list to
            ' belong to a grid.
            Me.m_Grid.AbortCurrentEdit()
            ' The columns are detached from a copy after the list is emptied. Detaching with
            ' removeFromGrid False keeps SetGrid from calling back into this list.
            Dim colTemp As New ArrayList(m_Columns)
            m_Columns.Clear()
            For Each col As TGridColumn In colTemp
                col.SetGrid(Nothing, False)
            Next
            NotifyChange()
        End Sub

        ''' proprieta'indice
        Default Public Property Item(ByVal index As Integer) As TGridColumn
            Get
                Item = CType(m_Columns.Item(index), TGridColumn)
            End Get
            Set(ByVal value As TGridColumn)
                ' A column already in the list anywhere, even in this same slot, is refused with
                ' an exception.
                If Me.Contains(value) Then Throw New Exception()
                ' The new column is attached before the old one is detached, so it is first pulled
                ' out of any other grid it belonged to.
                value.SetGrid(m_Grid, True)
                If Not Me.m_Columns.Item(index) Is Nothing Then Me(index).SetGrid(Nothing, False)
                m_Columns.Item(index) = value
                NotifyChange()
            End Set
        End Property


        ''' ritorna l'indice di una colonna
        Public Function IndexOf(ByVal column As TGridColumn) As Integer
            IndexOf = m_Columns.IndexOf(column)
        End Function

        '''  verifica se una colonna e' contenuta
        Public Function Contains(ByVal column As TGridColumn) As Boolean
            Contains = m_Columns.Contains(column)

        End Function


        Public Sub Remove(ByVal [column] As TGridColumn)
            ' The column keeps its grid reference. The notification is sent even when the column
            ' was not in the list.
            m_Columns.Remove([column])
            NotifyChange()
        End Sub


        Public Sub RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
            m_Columns.RemoveAt(index)
            NotifyChange()
        End Sub
        Public Sub RemoveList(ByVal lst As ICollection)
            ' All removals are reported to the grid with a single notification.
            For Each obj As Object In lst
                m_Columns.Remove(obj)
            Next
            NotifyChange()

        End Sub

        ''' ritorna la posizione a sinistra di una colonna
        Public Function GetColumnLeft(ByVal col As TGridColumn) As Integer
            ' Adds the widths of the visible columns to the left, plus 1 for each of them.
            ' Example: with visible widths 100 and 80 before this column, the left edge is
            ' 100+1+80+1 = 182. Hidden columns add nothing. The first column, and a column not in
            ' the list, give 0.
            Dim current As TGridColumn
            Dim start As Integer = 0
            Dim index As Integer = Me.IndexOf(col)

            Do While (index > 0)
                index = index - 1
                current = CType(m_Columns.Item(index), TGridColumn)
                If current.Visible Then
                    start = start + current.Width + 1
                End If
            Loop
            GetColumnLeft = start
        End Function

        ''' ritorna la colonna iessima
        ''' <param name="index">colonna di riferimento</param>
        ''' <returns>  colonna iessima</returns>
        Public Function GetColumnAtIndex(ByVal index As Integer) As TGridColumn
            ' Out-of-range indices return Nothing instead of throwing as Item does.
            If index >= 0 And index < m_Columns.Count Then
                GetColumnAtIndex = CType(m_Columns.Item(index), TGridColumn)
            Else
                GetColumnAtIndex = Nothing
            End If
        End Function


        ''' restituisce l'indice della colonna tramite il campo associato
        Public Function FindColumnIndex(ByVal mappingName As String) As Integer
            Dim j As Integer
            For j = 0 To m_Columns.Count - 1
                Dim col As TGridColumn = CType(m_Columns(j), TGridColumn)
                ' The comparison ignores case, and the first matching column wins when mapping
                ' names repeat.
                If 0 = String.Compare(mappingName, col.MappingName, True) Then Return j
            Next j
            Return -1
        End Function

        ''' restituisce la colonna tramite il campo associato (o niente se non esiste)
        Public Function FindColumn(ByVal mappingName As String) As TGridColumn
            Dim i As Integer = FindColumnIndex(mappingName)
            If i >= 0 Then
                Return Me.GetColumnAtIndex(i)
            Else
                Return Nothing
            End If
        End Function


        ''' riordina le colonne della grid
        Public Sub Reorder(ByVal order As ICollection)
            ' Columns named in the given order come first, in that order. The rest keep their
            ' relative order after them. Example: A,B,C,D reordered with C,A gives C,A,B,D. Items
            ' not in the list are skipped, and a repeated item is skipped the second time because
            ' it was already taken out. A Nothing order changes nothing and sends no notification.
            Dim newlist As New ArrayList
            If order Is Nothing Then Exit Sub
            For Each c As TGridColumn In order
                Dim i As Integer = m_Columns.IndexOf(c)
                If i >= 0 Then
                    newlist.Add(m_Columns.Item(i))
                    m_Columns.RemoveAt(i)
                End If
            Next
            For Each c As TGridColumn In m_Columns
                newlist.Add(c)
            Next
            m_Columns = newlist
            NotifyChange()
        End Sub

        ''' <summary>
        ''' crea una collezione di fields vuota per il bind
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CreateFieldsListFromColumns() As TDataRecordFields
            Dim lst As New ArrayList
            For Each col As TGridColumn In Me.m_Columns
                ' Columns without a mapping name, such as those made by AddNewColumn(headerText,
                ' width), get no field. Fields follow the column order.
                If Len(col.MappingName) = 0 Then Continue For
                Dim f As New TDataRecordFields.Field(col.MappingName, col.DataType)
                lst.Add(f)
            Next
            Return New TDataRecordFields(CType(lst.ToArray(GetType(TDataRecordFields.Field)), TDataRecordFields.Field()))

        End Function
        ''' <summary>
        ''' ritorna massimo numero dicolonne incolonnate nel gruppoheader
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetGroupHeaderMaxColspan() As Integer
            ' Returns 0 when no column has group headers.
            Dim maxcolspan As Integer = 0
            For Each col As TGridColumn In m_Columns
                If Not (col.GroupHeaders Is Nothing) Then
                    For Each gho As TGridGroupHeader In col.GroupHeaders
                        If gho.Colspan > maxcolspan Then maxcolspan = gho.Colspan
                    Next
                End If
            Next
            Return maxcolspan
        End Function


        ''' interfaccia IList
        Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
            m_Columns.CopyTo(array, index)
        End Sub

        Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
            Get
                Return m_Columns.IsSynchronized
            End Get
        End Property

        Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
            Get
                Return m_Columns.SyncRoot
            End Get
        End Property


        Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Columns.GetEnumerator()
        End Function


        Private Function Add_I(ByVal value As Object) As Integer Implements IList.Add
            ' Values that are not TGridColumn make the cast throw.
            Return Me.Add(CType(value, TGridColumn))
        End Function


        Private Function Contains_I(ByVal value As Object) As Boolean Implements IList.Contains
            ' The raw object is looked up without a cast, so a value of another type gives False
            ' here and -1 in IndexOf_I.
            Return m_Columns.Contains(value)

        End Function

        Private Function IndexOf_I(ByVal value As Object) As Integer Implements IList.IndexOf
            Return m_Columns.IndexOf(value)
        End Function

        Private Sub Insert_I(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
            Insert(index, CType(value, TGridColumn))
        End Sub


        Public ReadOnly Property IsFixedSize() As Boolean Implements IList.IsFixedSize
            Get
                Return Me.m_Columns.IsFixedSize
            End Get
        End Property

        Public ReadOnly Property IsReadOnly() As Boolean Implements IList.IsReadOnly
            Get
                Return m_Columns.IsReadOnly
            End Get
        End Property
        Private Property Item_I(ByVal index As Integer) As Object Implements IList.Item
            Get
                Return Me.Item(index)
            End Get
            Set(ByVal Value As Object)
                Me.Item(index) = CType(Value, TGridColumn)
            End Set
        End Property

        Private Sub Remove_I(ByVal value As Object) Implements IList.Remove
            Me.Remove(CType(value, TGridColumn))
        End Sub
    End Class

End Namespace
