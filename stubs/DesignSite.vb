' Stand-in for a page designer's host (the IDE that FormShield is dropped into), which can't be had here:
' a design-mode site that hands a sited control the document's URL and a change service that raises its
' events to whoever listens. It is no designer and creates no FormShieldDesigner.

''' <summary>
''' A design-mode ISite offering IWebFormsDocumentService and IComponentChangeService.
''' </summary>
Public Class DesignSite
    Implements ISite, IWebFormsDocumentService, IComponentChangeService

    Private ReadOnly _component As IComponent
    Private ReadOnly _documentUrl As String

    Public Event ComponentChanging As ComponentChangingEventHandler Implements IComponentChangeService.ComponentChanging
    Public Event ComponentChanged As ComponentChangedEventHandler Implements IComponentChangeService.ComponentChanged

    Public Sub New(ByVal component As IComponent, ByVal documentUrl As String)
        _component = component
        _documentUrl = documentUrl
    End Sub

    Public ReadOnly Property Component() As IComponent Implements ISite.Component
        Get
            Return _component
        End Get
    End Property

    Public ReadOnly Property DesignMode() As Boolean Implements ISite.DesignMode
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property DocumentUrl() As String Implements IWebFormsDocumentService.DocumentUrl
        Get
            Return _documentUrl
        End Get
    End Property

    Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
        ' Only these two service types get an answer; any other, such as IDesignerHost, gives
        ' Nothing in this stub, whereas a real designer host's site serves many more.
        If serviceType Is GetType(IWebFormsDocumentService) OrElse serviceType Is GetType(IComponentChangeService) Then Return Me
        Return Nothing
    End Function

    Public Sub OnComponentChanging(ByVal component As Object, ByVal member As MemberDescriptor) Implements IComponentChangeService.OnComponentChanging
        RaiseEvent ComponentChanging(Me, New ComponentChangingEventArgs(component, member))
    End Sub

    Public Sub OnComponentChanged(ByVal component As Object, ByVal member As MemberDescriptor, ByVal oldValue As Object, ByVal newValue As Object) Implements IComponentChangeService.OnComponentChanged
        RaiseEvent ComponentChanged(Me, New ComponentChangedEventArgs(component, member, oldValue, newValue))
    End Sub

#Region " Members the interfaces require and FormShield never calls "

    Public Event ComponentAdded As ComponentEventHandler Implements IComponentChangeService.ComponentAdded
    Public Event ComponentAdding As ComponentEventHandler Implements IComponentChangeService.ComponentAdding
    Public Event ComponentRemoved As ComponentEventHandler Implements IComponentChangeService.ComponentRemoved
    Public Event ComponentRemoving As ComponentEventHandler Implements IComponentChangeService.ComponentRemoving
    Public Event ComponentRename As ComponentRenameEventHandler Implements IComponentChangeService.ComponentRename
    Public Event LoadComplete As EventHandler Implements IWebFormsDocumentService.LoadComplete

    Public Property Name() As String Implements ISite.Name

    Public ReadOnly Property Container() As IContainer Implements ISite.Container
        Get
            ' Container is always Nothing here, unlike a site from a System.ComponentModel
            ' container, which returns that container.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property IsLoading() As Boolean Implements IWebFormsDocumentService.IsLoading
        Get
            Return False
        End Get
    End Property

    Public Function CreateDiscardableUndoUnit() As Object Implements IWebFormsDocumentService.CreateDiscardableUndoUnit
        Return Nothing
    End Function

    Public Sub DiscardUndoUnit(ByVal undoUnit As Object) Implements IWebFormsDocumentService.DiscardUndoUnit
    End Sub

    Public Sub EnableUndo(ByVal enable As Boolean) Implements IWebFormsDocumentService.EnableUndo
    End Sub

    Public Sub UpdateSelection() Implements IWebFormsDocumentService.UpdateSelection
    End Sub

#End Region

End Class
