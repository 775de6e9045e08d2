' STAND-IN for the report engine Stimulsoft.Report (a renderer, not rebuilt here). It holds only
' the members the library calls: report variables, the author, the shared viewer settings, and for
' the custom reports the designer options, the data sources of the dictionary, a designer that
' shows nothing, and a layout saved/loaded as one text line per data source ("name:col=type;...").
Namespace Global.Stimulsoft.Report

    Public Class StiReport
        Implements IDisposable

        Public ReadOnly Property Dictionary As New Dictionary.StiDictionary
        Public Property ReportAuthor As String

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Sub Load(ByVal Layout As Byte())
            Dictionary.DataSources.Clear()
            For Each linha As String In Text.Encoding.UTF8.GetString(Layout).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim fonte As New Dictionary.StiDataTableSource(linha.Split(":"c)(0), linha.Split(":"c)(0))
                For Each coluna As String In linha.Split(":"c)(1).Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    fonte.Columns.Add(coluna.Split("="c)(0), Type.GetType(coluna.Split("="c)(1)))
                Next
                Dictionary.DataSources.Add(fonte)
            Next
        End Sub

        ''' <summary>
        ''' The designer is a window; here it shows nothing and leaves the report as it was.
        ''' </summary>
        Public Sub Design(ByVal Modal As Boolean)
        End Sub

        Public Sub Save(ByVal Destino As IO.Stream)
            Dim texto As New Text.StringBuilder
            For Each fonte As Dictionary.StiDataTableSource In Dictionary.DataSources
                texto.Append(fonte.Name).Append(":")
                For Each coluna As KeyValuePair(Of String, Type) In fonte.Columns
                    texto.Append(coluna.Key).Append("=").Append(coluna.Value.FullName).Append(";")
                Next
                texto.Append(vbLf)
            Next
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(texto.ToString())
            Destino.Write(bytes, 0, bytes.Length)
        End Sub
    End Class

    Public Class StiOptions
        Public Class Designer
            Public Shared Property DontAskSaveReport As Boolean
            Public Shared Property PreviewReportVisible As Boolean = True
            Public Shared Property HtmlPreviewReportVisible As Boolean = True
            Public Shared Property CodeTabVisible As Boolean = True
        End Class
    End Class

    Public Class StiConfig
        Public Shared ReadOnly Property Services As New ComponentModel.Design.ServiceContainer

        Shared Sub New()
            Services.AddService(GetType(Viewer.StiViewerConfigService), New Viewer.StiViewerConfigService)
        End Sub

        Public Shared Sub Load()
        End Sub

        Public Shared Sub Save()
        End Sub
    End Class

End Namespace

Namespace Global.Stimulsoft.Report.Dictionary

    Public Class StiDictionary
        Public ReadOnly Property Variables As New StiVariablesCollection
        Public ReadOnly Property DataSources As New List(Of StiDataTableSource)
    End Class

    ''' <summary>
    ''' A data source named Name, whose columns (name, type) are kept in order.
    ''' </summary>
    Public Class StiDataTableSource
        Implements IDisposable

        Public ReadOnly Property Name As String
        Public ReadOnly Property Columns As New StiDataColumnsCollection

        Public Sub New(ByVal NameInSource As String, ByVal Name As String)
            Me.Name = Name
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class StiDataColumnsCollection
        Inherits List(Of KeyValuePair(Of String, Type))

        Public Overloads Sub Add(ByVal Nome As String, ByVal Tipo As Type)
            Add(New KeyValuePair(Of String, Type)(Nome, Tipo))
        End Sub
    End Class

    Public Class StiVariable
        Public Property Name As String
        Public Property ValueObject As Object
    End Class

    Public Class StiVariablesCollection
        Inherits Collections.ObjectModel.KeyedCollection(Of String, StiVariable)

        Protected Overrides Function GetKeyForItem(ByVal item As StiVariable) As String
            Return item.Name
        End Function
    End Class

End Namespace

Namespace Global.Stimulsoft.Report.Viewer

    Public Class StiViewerConfigService
        Public Property OpenEnabled As Boolean = True
        Public Property PrintEnabled As Boolean = True
        Public Property SaveEnabled As Boolean = True
        Public Property SaveDocumentFileEnabled As Boolean = True
        Public Property SendEMailDocumentFileEnabled As Boolean = True
        Public Property SendEMailEnabled As Boolean = True
    End Class

End Namespace
