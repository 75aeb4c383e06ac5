Imports System
Imports System.Xml
Imports System.IO
Imports System.Text
''' <summary>
''' Writer that reformats the text of one named element as a day/month/year date and writes
''' everything else unchanged.
''' </summary>
Public Class WriteXMLDateField
    Inherits XmlTextWriter
    Sub New(ByVal writer As TextWriter, ByVal watchElement As String)
        MyBase.New(writer)
        m_watchElement = watchElement
    End Sub
    Sub New(ByVal Filename As String, ByVal watchElement As String)
        ' Output written to a file is encoded as ASCII.
        MyBase.New(Filename, System.Text.Encoding.ASCII)
        m_watchElement = watchElement

    End Sub
    'Instance variables  
    Private m_watchElement As String ' the element we are looking for  
    Private onWatch As Boolean ' true when on watch element  
    ' Monitor when we are on the watch element 
    Public Overrides Sub WriteStartElement(ByVal prefix As String, ByVal localName As String, ByVal ns As String)
        MyBase.WriteStartElement(prefix, localName, ns)
        ' The match is exact and case-sensitive on the local name; prefix and namespace are not
        ' checked.
        If 0 = String.Compare(m_watchElement, localName) Then
            onWatch = True
        Else
            onWatch = False
        End If
    End Sub
    ' Write the content after element 
    Public Overrides Sub WriteString(ByVal text As String)
        ' Are we on the watch element?  
        If onWatch Then
            ' Text that does not parse as a date is written as given. Watching ends after the
            ' first string, so only the first text write inside the element is reformatted.
            Try
                ' Yes, parse the string and format the result 
                text = DateTime.Parse(text).ToString("dd/MM/yyyy")
            Catch e As Exception
            End Try
            ' Turn watching off 
            onWatch = False
        End If
        MyBase.WriteString(text)
    End Sub
End Class
