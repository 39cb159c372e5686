' Loads plugin exports of type T through MEF from one plugin file together with this assembly,
' then returns those whose Name metadata matches a tag. The importer composes itself, so the
' ImportMany property receives the plugin exports, while the exported SupervisorFunctions instance
' is offered to plugins that import IHost.
Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.ComponentModel.Composition.Primitives
Imports Effector.Plugin.Interface

Public Class MEFImporter(Of T)

    <ImportMany(AllowRecomposition:=True)>
    Public Property [imports] As IEnumerable(Of Lazy(Of T, IMetadata))

    <Export()>
    Public Property SupervisorFunctions As IHost

    Protected directoryCatalog As DirectoryCatalog = Nothing

    Private Sub New()

    End Sub

    Public Sub New(ByVal path As String)
        Me.New()
        ' The path is split into a directory and a file-name pattern, so plugins\Foo.dll catalogs
        ' only Foo.dll inside plugins.
        directoryCatalog = New DirectoryCatalog(IO.Path.GetDirectoryName(path), IO.Path.GetFileName(path))
    End Sub

    Protected Sub DoImport(ByVal path As String)
        Dim catalog As AggregateCatalog = New AggregateCatalog
        catalog.Catalogs.Add(directoryCatalog)
        catalog.Catalogs.Add(New AssemblyCatalog(System.Reflection.Assembly.GetExecutingAssembly))
        Dim container As CompositionContainer = New CompositionContainer(catalog)
        SupervisorFunctions = New SupervisorFunctions
        container.ComposeParts(Me)
    End Sub


    Public Function LoadByMEF(ByVal path As String, ByVal name As String) As Generic.ICollection(Of T)
        Dim ptList As New List(Of T)
        DoImport(path)
        For Each pt As Lazy(Of T, IMetadata) In [imports]
            ' An empty or Nothing name keeps every export; Value creates the part only for the
            ' entries that are kept.
            If pt.Metadata.Name = name OrElse String.IsNullOrEmpty(name) Then
                ptList.Add(pt.Value)
            End If
        Next
        Return ptList
    End Function

End Class

''' <summary>
''' Loads the exports of type T with the given Name metadata from a plugin file.
''' </summary>
Public Class MEFLoader

    Public Function LoadByTag(Of T)(ByVal sPath As String, ByVal sTag As String) As Generic.ICollection(Of T)
        Return New MEFImporter(Of T)(sPath).LoadByMEF(sPath, sTag)
    End Function

End Class
