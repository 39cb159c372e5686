Imports System.ComponentModel.Composition
Imports System.Windows

<Export(GetType(Plugin.Interface.IPluginControl))>
<ExportMetadata("Name", "Dictionary")>
Partial Public Class Dictionary
    Inherits ResourceDictionary
    Implements Plugin.Interface.IPluginControl
    ''' <summary>
    ''' Exported as IPluginControl named "Dictionary". MEFImporter finds it through its assembly
    ''' catalog.
    ''' </summary>
    Public Shared ReadOnly MySceneHostVM As String = "MySceneHostVM"

    Public Sub New()
        ' Chiamata richiesta dalla finestra di progettazione.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().

    End Sub
End Class
