''' <summary>
''' Holds the contents of one package description: a name, a version and one list per kind of entry.
''' The kinds are macros, macro templates, allgMacroCode, XAML and Xamarin entries with their
''' styles, and dependencies. Every list starts empty, and each getter returns the stored list
''' itself, so callers add or remove entries in place. Most entry kinds share sname and
''' overwriteable through PMEntryBase; dependencies instead carry a package and a version.
''' </summary>
Public Class clsPaketBeschreibung


    ''' <summary>
    ''' The name starts as an empty string, not Nothing.
    ''' </summary>
    Private _PaketName As String = ""
    Public Property PaketName() As String
        Get
            Return _PaketName
        End Get
        Set(ByVal value As String)
            _PaketName = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the name, the version has no initializer, so it reads as Nothing until it is
    ''' assigned.
    ''' </summary>
    Private _version As String
    Public Property Version() As String
        Get
            Return _version
        End Get
        Set(ByVal value As String)
            _version = value
        End Set
    End Property

    ''' <summary>
    ''' Each list is created empty here, and the same holds for the lists below. A setter may
    ''' replace a list with another one or with Nothing, and the getter then returns whatever was
    ''' stored.
    ''' </summary>
    Private _macros As List(Of PMmacroEntry) = New List(Of PMmacroEntry)
    Public Property Macros() As List(Of PMmacroEntry)
        Get
            Return _macros
        End Get
        Set(ByVal value As List(Of PMmacroEntry))
            _macros = value
        End Set
    End Property

    Private _macroTemplates As List(Of PMmacroTemplateEntry) = New List(Of PMmacroTemplateEntry)
    Public Property MacroTemplates() As List(Of PMmacroTemplateEntry)
        Get
            Return _macroTemplates
        End Get
        Set(ByVal value As List(Of PMmacroTemplateEntry))
            _macroTemplates = value
        End Set
    End Property

    Private _allgMacroCode As List(Of PMallgMacroCodeEntry) = New List(Of PMallgMacroCodeEntry)
    Public Property allgMacroCode() As List(Of PMallgMacroCodeEntry)
        Get
            Return _allgMacroCode
        End Get
        Set(ByVal value As List(Of PMallgMacroCodeEntry))
            _allgMacroCode = value
        End Set
    End Property

    Private _xamls As List(Of PMxamlEntry) = New List(Of PMxamlEntry)
    Public Property XAMLS() As List(Of PMxamlEntry)
        Get
            Return _xamls
        End Get
        Set(ByVal value As List(Of PMxamlEntry))
            _xamls = value
        End Set
    End Property

    Private _xamlstyles As List(Of PMxamlStyleEntry) = New List(Of PMxamlStyleEntry)
    Public Property XAMLstyles() As List(Of PMxamlStyleEntry)
        Get
            Return _xamlstyles
        End Get
        Set(ByVal value As List(Of PMxamlStyleEntry))
            _xamlstyles = value
        End Set
    End Property

    Private _xamarins As List(Of PMxamarinEntry) = New List(Of PMxamarinEntry)
    Public Property XAMARIN() As List(Of PMxamarinEntry)
        Get
            Return _xamarins
        End Get
        Set(ByVal value As List(Of PMxamarinEntry))
            _xamarins = value
        End Set
    End Property

    Private _xamarinstyles As List(Of PMxamarinStyleEntry) = New List(Of PMxamarinStyleEntry)
    Public Property XAMARINstyles() As List(Of PMxamarinStyleEntry)
        Get
            Return _xamarinstyles
        End Get
        Set(ByVal value As List(Of PMxamarinStyleEntry))
            _xamarinstyles = value
        End Set
    End Property

    ''' <summary>
    ''' Each dependency can be written out as "package;version" through GetDependencyFileString.
    ''' </summary>
    Private _dependencies As List(Of PMdependencyEntry) = New List(Of PMdependencyEntry)
    Public Property dependencies() As List(Of PMdependencyEntry)
        Get
            Return _dependencies
        End Get
        Set(ByVal value As List(Of PMdependencyEntry))
            _dependencies = value
        End Set
    End Property


End Class
