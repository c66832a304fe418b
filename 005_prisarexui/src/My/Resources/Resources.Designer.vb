Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("prisarex.ui.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Do you really want to cancel your unsaved changes ?.
        '''</summary>
        Friend ReadOnly Property CancelChangesPrompt() As String
            Get
                Return ResourceManager.GetString("CancelChangesPrompt", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Apply changes.
        '''</summary>
        Friend ReadOnly Property cmdApplyChanges() As String
            Get
                Return ResourceManager.GetString("cmdApplyChanges", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Cancel.
        '''</summary>
        Friend ReadOnly Property cmdCancel() As String
            Get
                Return ResourceManager.GetString("cmdCancel", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Ok.
        '''</summary>
        Friend ReadOnly Property cmdOk() As String
            Get
                Return ResourceManager.GetString("cmdOk", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Copy.
        '''</summary>
        Friend ReadOnly Property Copy() As String
            Get
                Return ResourceManager.GetString("Copy", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property dbl() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("dbl", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Address.
        '''</summary>
        Friend ReadOnly Property FieldsGroupAddr() As String
            Get
                Return ResourceManager.GetString("FieldsGroupAddr", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to City.
        '''</summary>
        Friend ReadOnly Property FieldsGroupCity() As String
            Get
                Return ResourceManager.GetString("FieldsGroupCity", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Name.
        '''</summary>
        Friend ReadOnly Property FieldsGroupName() As String
            Get
                Return ResourceManager.GetString("FieldsGroupName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Do you really want to quit ?.
        '''</summary>
        Friend ReadOnly Property QuitConfirmationPrompt() As String
            Get
                Return ResourceManager.GetString("QuitConfirmationPrompt", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to %1 record(s).
        '''</summary>
        Friend ReadOnly Property RecordCount() As String
            Get
                Return ResourceManager.GetString("RecordCount", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property search() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("search", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property table() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("table", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Cancel current process ?.
        '''</summary>
        Friend ReadOnly Property WorkerCancelPrompt() As String
            Get
                Return ResourceManager.GetString("WorkerCancelPrompt", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Please wait...
        '''</summary>
        Friend ReadOnly Property WorkerInitMessage() As String
            Get
                Return ResourceManager.GetString("WorkerInitMessage", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
