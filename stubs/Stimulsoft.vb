' STAND-IN for the report engine Stimulsoft.Report (a renderer, not rebuilt here). It holds only
' the members the library calls: report variables, the author, and the shared viewer settings.
Namespace Global.Stimulsoft.Report

    Public Class StiReport
        Implements IDisposable

        Public ReadOnly Property Dictionary As New Dictionary.StiDictionary
        Public Property ReportAuthor As String

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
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
