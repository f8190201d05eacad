' Stand-in for the shell's data store: reads the XML files of the shell's data folder into business entities, and entities back into XML.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

Namespace ShellServices

    ''' <summary>
    ''' The shell's data folder. Each file holds elements whose attributes are property values; a
    ''' child element fills the property (or adds to the list property) whose type is named like it,
    ''' with or without a leading "c" (Participant fills a ClientList(Of cParticipant)).
    ''' </summary>
    Public Class DataFolder
        Public ReadOnly Property Path As String

        Public Sub New(ByVal path As String)
            Me.Path = System.IO.Path.GetFullPath(path)
        End Sub

        ''' <summary>
        ''' The root element of a file, or Nothing when the file is missing.
        ''' </summary>
        Public Function Root(ByVal fileName As String) As XElement
            Dim file As String = System.IO.Path.Combine(Path, fileName)
            If Not System.IO.File.Exists(file) Then Return Nothing
            Return XDocument.Load(file).Root
        End Function

        ''' <summary>
        ''' Every element of that name in the file, read as T.
        ''' </summary>
        Public Function Read(Of T As New)(ByVal fileName As String, ByVal elementName As String) As List(Of T)
            Dim rootElement As XElement = Root(fileName)
            If rootElement Is Nothing Then Return New List(Of T)
            Return rootElement.Descendants(elementName).Select(Function(e) CType(Fill(New T(), e), T)).ToList()
        End Function

        Public Shared Function Fill(ByVal item As Object, ByVal element As XElement) As Object
            Dim props As PropertyInfo() = item.GetType().GetProperties()
            For Each attribute As XAttribute In element.Attributes()
                Dim prop As PropertyInfo = props.FirstOrDefault(Function(p) p.Name = attribute.Name.LocalName AndAlso p.CanWrite)
                If prop IsNot Nothing Then prop.SetValue(item, Convert(attribute.Value, prop.PropertyType))
            Next
            For Each child As XElement In element.Elements()
                For Each prop As PropertyInfo In props
                    Dim type As Type = prop.PropertyType
                    Dim isList As Boolean = type.IsGenericType AndAlso GetType(IList).IsAssignableFrom(type)
                    Dim itemType As Type = If(isList, type.GetGenericArguments()(0), type)
                    If itemType.Name <> child.Name.LocalName AndAlso itemType.Name <> "c" & child.Name.LocalName Then Continue For
                    Dim value As Object = Fill(Activator.CreateInstance(itemType), child)
                    If isList Then CType(prop.GetValue(item), IList).Add(value) Else prop.SetValue(item, value)
                    Exit For
                Next
            Next
            Return item
        End Function

        ''' <summary>
        ''' The element Fill reads back: simple values as attributes, list items and other objects as child elements.
        ''' </summary>
        Public Shared Function ToElement(ByVal item As Object) As XElement
            Dim type As Type = item.GetType()
            Dim element As New XElement(type.Name)
            For Each prop As PropertyInfo In type.GetProperties().Where(Function(p) p.CanWrite AndAlso p.CanRead)
                Dim value As Object = prop.GetValue(item)
                If value Is Nothing Then Continue For
                If TypeOf value Is Byte() Then
                    element.SetAttributeValue(prop.Name, System.Convert.ToBase64String(CType(value, Byte())))
                ElseIf TypeOf value Is IList Then
                    For Each child As Object In CType(value, IList)
                        element.Add(ToElement(child))
                    Next
                ElseIf TypeDescriptor.GetConverter(value.GetType()).CanConvertFrom(GetType(String)) Then
                    element.SetAttributeValue(prop.Name, TypeDescriptor.GetConverter(value.GetType()).ConvertToInvariantString(value))
                Else
                    element.Add(ToElement(value))
                End If
            Next
            Return element
        End Function

        ''' <summary>
        ''' Text to a property value: invariant culture, base-64 for bytes, blank is Nothing.
        ''' </summary>
        Public Shared Function Convert(ByVal text As String, ByVal type As Type) As Object
            Dim target As Type = If(Nullable.GetUnderlyingType(type), type)
            If String.IsNullOrEmpty(text) AndAlso target IsNot GetType(String) Then Return Nothing
            If target Is GetType(Byte()) Then Return System.Convert.FromBase64String(text)
            Return TypeDescriptor.GetConverter(target).ConvertFromInvariantString(text)
        End Function
    End Class

End Namespace
