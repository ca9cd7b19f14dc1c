Imports System.ComponentModel
Imports System.Xml

Namespace Global.ProfilerData

  ''' <summary>
  ''' One profile of the collection export.
  ''' </summary>
  Public Class clsProfile

    ''' <summary>
    ''' The cover files are named after it: "&lt;ID&gt;f.jpg" and "&lt;ID&gt;b.jpg".
    ''' </summary>
    Public Property ID As String = String.Empty
    Public Property Title As String = String.Empty
    Public Property CollectionNumber As Integer

  End Class

  ''' <summary>
  ''' Reads a collection export (a Collection element holding one DVD element per profile) in the
  ''' background, reporting the share of the file read as a percentage.
  ''' </summary>
  Public Class ProData
    Inherits BackgroundWorker

    Public Structure TitleID
      Public Title As String
      Public ID As String
    End Structure

    ''' <summary>
    ''' The profiles read, keyed by ID. It is empty until a load ends.
    ''' </summary>
    Public Property ProfilerDictionary As New Dictionary(Of String, clsProfile)
    Public Property TitleList As TitleID() = {}

    Private m_FileName As String
    Private m_CollectionType As String

    Public Sub New()
      WorkerReportsProgress = True
    End Sub

    ''' <summary>
    ''' Starts reading FileName and returns at once. Only profiles whose CollectionType is
    ''' CollectionType are kept; an empty CollectionType keeps every profile.
    ''' </summary>
    Public Sub Load(FileName As String, CollectionType As String)
      m_FileName = FileName
      m_CollectionType = CollectionType
      RunWorkerAsync()
    End Sub

    Protected Overrides Sub OnDoWork(e As DoWorkEventArgs)
      Dim dict As New Dictionary(Of String, clsProfile)
      Dim lastPercent = -1

      ' The export is read as a stream, one DVD element at a time, as it can be large.
      Using fs As New IO.FileStream(m_FileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read),
            reader = XmlReader.Create(fs)
        reader.MoveToContent()
        While Not reader.EOF
          If reader.NodeType <> XmlNodeType.Element OrElse reader.Name <> "DVD" Then
            reader.Read()
            Continue While
          End If

          ' ReadFrom leaves the reader on the node after the element.
          Dim dvd = CType(XNode.ReadFrom(reader), XElement)
          If m_CollectionType = String.Empty OrElse CStr(dvd.Element("CollectionType")) = m_CollectionType Then
            Dim proFile As New clsProfile With {
                .ID = CStr(dvd.Element("ID")),
                .Title = If(CStr(dvd.Element("Title")), String.Empty)
              }
            ' An empty collection number reads as 0.
            Integer.TryParse(CStr(dvd.Element("CollectionNumber")), proFile.CollectionNumber)
            dict(proFile.ID) = proFile
          End If

          Dim percent = CInt(fs.Position * 100 \ fs.Length)
          If percent <> lastPercent Then
            lastPercent = percent
            ReportProgress(percent)
          End If
        End While
      End Using

      If lastPercent <> 100 Then ReportProgress(100)
      ProfilerDictionary = dict
      TitleList = dict.Values.Select(Function(x) New TitleID With {.Title = x.Title, .ID = x.ID}).ToArray
    End Sub

  End Class

End Namespace
