' Declares the global event-broker publications for the abstract generic presenter, covering menu
' updates, messages, dialogs, family search and alert loading. The CompositeUI EventBroker
' delivers each raised event to every subscriber registered under the same topic string anywhere
' in the application, because the scope is Global. Subscribers bind to the attribute's topic text,
' not to the event name, so renaming a topic silently disconnects them.
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities

Partial Public MustInherit Class ClinicServicePresenter(Of TView)
    Inherits TALMEBEX.Infrastructure.Interface.Presenter(Of TView)


    ''' <summary>
    ''' The payload is a whole ToolStripMenuItem, so receivers get the menu item itself rather than
    ''' a description of it.
    ''' </summary>
    <EventPublication("FileMenuUpdate", PublicationScope.Global)>
    Public Event UpdateClinicServiceFileMenu As EventHandler(Of EventArgs(Of System.Windows.Forms.ToolStripMenuItem))
    <EventPublication("ViewMenuUpdate", PublicationScope.Global)>
    Public Event UpdateClinicServiceViewMenu As EventHandler(Of EventArgs(Of System.Windows.Forms.ToolStripMenuItem))
    ''' <summary>
    ''' Unlike the update topics, deletion identifies the menu item only by a String.
    ''' </summary>
    <EventPublication("FileMenuDelete", PublicationScope.Global)>
    Public Event DeleteClinicServiceFileMenu As EventHandler(Of EventArgs(Of String))
    <EventPublication("PrintoutMenuClear", PublicationScope.Global)>
    Public Event ClearClinicServicePrintoutMenu As EventHandler(Of EventArgs)
    ''' <summary>
    ''' The whole ClientList of cErrorMessage goes out in one event, not one event per message.
    ''' </summary>
    <EventPublication("ShowMessages", PublicationScope.Global)>
    Public Event SendMessages As EventHandler(Of EventArgs(Of ClientList(Of cErrorMessage)))
    <EventPublication("ShowOverAgeAndDeceased", PublicationScope.Global)>
    Public Event ShowOverAgeAndDeceased As EventHandler(Of EventArgs)
    <EventPublication("ShowSignatureHistory", PublicationScope.Global)>
    Public Event ShowSignatureHistory As EventHandler(Of EventArgs)
    <EventPublication("RRSignatureCapture", PublicationScope.Global)>
    Public Event ShowRRSignatureCapture As EventHandler(Of EventArgs)
    ''' <summary>
    ''' The topic spells "Unapplied" with a lower-case a while the event spells "UnApplied";
    ''' subscribers must copy the topic text exactly.
    ''' </summary>
    <EventPublication("ViewUploadDataFromErrorAndUnappliedDelta", PublicationScope.Global)>
    Public Event ViewUploadDataFromErrorAndUnAppliedDelta As EventHandler(Of EventArgs(Of String))
    <EventPublication("ShowDocumentScan", PublicationScope.Global)>
    Public Event ShowDocumentScan As EventHandler(Of EventArgs)
    <EventPublication("ShowChangeMICRPrinter", PublicationScope.Global)>
    Public Event ShowChangeMICRPrinter As EventHandler(Of EventArgs)
    ''' <summary>
    ''' This topic contains spaces, and the spaces are part of the string that has to match.
    ''' </summary>
    <EventPublication("Get Family Search ID", PublicationScope.Global)>
    Public Event LoadNewFamily As EventHandler(Of EventArgs(Of System.Guid))
    ''' <summary>
    ''' Event send out searchResultID to change the QueueSearchItemID of the current tabpage selected
    ''' </summary>
    <EventPublication("Set Family Search ID", PublicationScope.Global)>
    Public Event SendSearchResultID As EventHandler(Of EventArgs(Of System.Guid, Integer))
    ''' <summary>
    ''' The topic here is "nodeClinicServicesSearchSimple", which does not match the event name, so
    ''' subscribers must use this string.
    ''' </summary>
    <EventPublication("nodeClinicServicesSearchSimple", PublicationScope.Global)>
    Public Event LoadSearchSimple As EventHandler(Of EventArgs)

    <EventPublication("LoadFamilyAlerts", PublicationScope.Global)>
    Public Event LoadFamilyAlerts As EventHandler(Of EventArgs)
    <EventPublication("RemoveFamilyAlerts", PublicationScope.Global)>
    Public Event RemoveFamilyAlerts As EventHandler(Of EventArgs)
    <EventPublication("LoadFoodBenefitsAlerts", PublicationScope.Global)>
    Public Event LoadFoodBenefitsAlerts As EventHandler(Of EventArgs)

End Class
