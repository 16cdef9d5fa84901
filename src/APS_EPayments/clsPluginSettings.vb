Imports J2

Namespace APS_EPayments
  ''' <summary>
  ''' Settings for this plug-in. The host stores them as the XML produced by SerializeToXML and
  ''' returns them for DeserializeFromXML.
  ''' </summary>
  Public Class clsPluginSettings
    Inherits J2.myPropertyGridPropertiesClass

#Region "Public Properties"

    Public Property SortOrder As Byte
      Get
        Return _SortOrder
      End Get
      Set(value As Byte)
        ' Byte already rules out negatives, so only the upper bound can fail here. For example,
        ' 150 throws and 99 is accepted.
        If Not CInt(value).IsBetween(0, 99) Then Throw New Exception("Sort Order value must be between 0 and 99")
        _SortOrder = value
      End Set
    End Property
    ''' <summary>
    ''' The value kept when the stored XML has no SortOrder element.
    ''' </summary>
    Private _SortOrder As Byte = 50

    Public Property Enabled As Boolean = True

    <ComponentModel.DefaultValue("")>
    Public Property IBANNumber As String = ""

    <ComponentModel.DefaultValue("")>
    Public Property BICCode As String = ""

    <ComponentModel.DefaultValue("")>
    Public Property CorporateBusinessCode As String
      Get
        Return _CBC
      End Get
      Set(value As String)
        ' Nothing is rejected, but an empty string is accepted.
        If value Is Nothing Then Throw New FormatException("CBC is of an invalid format. Please check!")
        _CBC = value
      End Set
    End Property
    Private _CBC As String = Nothing

    <ComponentModel.DefaultValue("")>
    <ComponentModel.Editor(GetType(J2.GenericFolderEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property DestinationDirectoryPath As String = Nothing

    Public Property TestCode As enumTestCode = enumTestCode.TestSystem

    Public Property BatchBooking As Boolean = True

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Deserializes the values provided in XML format into an instance of the Settings class.
    ''' </summary>
    ''' <param name="XMLString">A String containing the XML data to be deserialized.</param>
    ''' <returns>An instance of the current class instantiated with the deserialized data.</returns>
    Public Shared Function DeserializeFromXML(XMLString As String) As clsPluginSettings
      Dim retSettings As clsPluginSettings
      Dim serializer = New Xml.Serialization.XmlSerializer(GetType(clsPluginSettings))

      Using ms = New System.IO.MemoryStream
        ' The text is written as UTF-8, as SerializeToXML reads it, every byte of it.
        ms.Write(System.Text.Encoding.UTF8.GetBytes(XMLString), 0, System.Text.Encoding.UTF8.GetByteCount(XMLString))
        ' Rewind first, or Deserialize would start reading at the end of the stream.
        ms.Seek(0, IO.SeekOrigin.Begin)
        ' An empty string gives a default instance instead of a deserializer error.
        If ms.Length > 0 Then retSettings = CType(serializer.Deserialize(ms), clsPluginSettings) Else retSettings = New clsPluginSettings()
        ms.Close()
      End Using
      Return retSettings
    End Function

    ''' <summary>
    ''' In reverse of what happens in the DeserializeFromXML() method, this function serializes the current package settings values into the XML string format.
    ''' </summary>
    ''' <returns>Returns a String containing the XML used to serialize the current package settings' values.</returns>
    Public Function SerializeToXML() As String
      Dim retString = ""
      Try
        Dim serializer = New Xml.Serialization.XmlSerializer(Me.GetType)
        Using mNewFile = New IO.MemoryStream
          serializer.Serialize(mNewFile, Me)
          ' Rewind first, or ReadToEnd would return nothing.
          mNewFile.Seek(0, IO.SeekOrigin.Begin)
          retString = New IO.StreamReader(mNewFile, System.Text.Encoding.UTF8).ReadToEnd
          mNewFile.Close()
        End Using
      Catch ex As Exception
        System.Diagnostics.Debugger.Break()
      End Try
      ' The result is an empty string when serialization fails.
      Return retString
    End Function

#End Region

  End Class
End Namespace
