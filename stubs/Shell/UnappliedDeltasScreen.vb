' Stand-in for the shell's View/Upload Unapplied Deltas screen: server errors by group id, and the client's stored deltas (*.gz in the data folder).
Imports System.IO
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Public Class UnappliedDeltasScreen
    <ServiceDependency()> Public Property WorkItem As WorkItem

    Public Handler As IHandleErrorAndDeltaInterface
    Public Form As Form
    Public GroupId As TextBox
    Public Deltas As ComboBox
    Public Result As TextBox

    <EventPublication("BOForUnappliedData", PublicationScope.Global)>
    Public Event BOForUnappliedData As EventHandler(Of EventArgs(Of String, Boolean, IHandleErrorAndDeltaInterface))

    ''' <summary>
    ''' A screen of an area asks for its unapplied data; the area's module hands the handler, and the window opens.
    ''' </summary>
    <EventSubscription("ViewUploadDataFromErrorAndUnappliedDelta", Thread:=ThreadOption.UserInterface)>
    Public Sub OnViewUpload(ByVal sender As Object, ByVal e As EventArgs(Of String))
        Dim ask As New EventArgs(Of String, Boolean, IHandleErrorAndDeltaInterface)(e.Data, False, Nothing)
        RaiseEvent BOForUnappliedData(Me, ask)
        If Not ask.Second Then Return
        Handler = ask.Third
        Form?.Close()
        Form = New Form() With {.Text = "View/Upload Unapplied Deltas", .Size = New Size(700, 500)}
        GroupId = New TextBox() With {.Width = 80}
        Deltas = New ComboBox() With {.Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList}
        Deltas.Items.AddRange(Directory.GetFiles(Shell.Data.Path, "*.gz").Select(Function(f) Path.GetFileName(f)).ToArray())
        Result = New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Both, .WordWrap = False}
        Dim bar As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True}
        bar.Controls.AddRange(New Control() {New Label() With {.Text = "Group ID", .AutoSize = True}, GroupId, Button("Get Error", AddressOf GetError),
                                             Deltas, Button("View Delta", AddressOf ViewDelta), Button("Upload", AddressOf Upload)})
        Form.Controls.AddRange(New Control() {Result, bar})
        Form.Show(Shell)
    End Sub

    Private ReadOnly Property Shell As ShellForm
        Get
            Return CType(WorkItem.Items("Shell"), ShellForm)
        End Get
    End Property

    Private Shared Function Button(ByVal text As String, ByVal click As Action) As Button
        Dim result As New Button() With {.Text = text, .AutoSize = True}
        AddHandler result.Click, Sub() click()
        Return result
    End Function

    Public Sub GetError()
        Result.Text = Handler.GetError(CInt(GroupId.Text))
    End Sub

    Public Sub ViewDelta()
        Result.Text = Handler.GetDataInDelta(File.ReadAllBytes(Path.Combine(Shell.Data.Path, Deltas.Text)))
    End Sub

    ''' <summary>
    ''' Uploads the XML in the result box and shows the server's messages in its place.
    ''' </summary>
    Public Sub Upload()
        Result.Lines = Handler.UploadDataInDelta(Result.Text)
    End Sub
End Class
