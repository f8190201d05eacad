' Starts the module when it loads: the injected root work item receives a new child
' ControlledWorkItem of ModuleController, and that controller's Run is called at once.
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Infrastructure.Interface

Public Class ModuleInitializer
    Inherits ModuleInit

    Private _rootWorkItem As WorkItem

    <Microsoft.Practices.ObjectBuilder.InjectionConstructor()> _
    Public Sub New(<ServiceDependency()> ByVal rootWorkItem As WorkItem)
        _rootWorkItem = rootWorkItem
    End Sub

    Public Overrides Sub Load()
        MyBase.Load()
        Dim cwi As ControlledWorkItem(Of ModuleController) = _rootWorkItem.WorkItems.AddNew(Of ControlledWorkItem(Of ModuleController))()
        cwi.Controller.Run()

    End Sub
End Class
