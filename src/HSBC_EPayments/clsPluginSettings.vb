' Holds a plugin's editable settings and converts them to and from one XML string with
' XmlSerializer, so the host can store them as a single value. It matches the BOV settings class
' except that the subscriber id must pass SafeTextStrict(11, 11), and SortOrder and Enabled carry
' no DefaultValue attributes.
Imports J2.J2RegEx
Imports J2.ComparableExtensions

Namespace HSBC_EPayments
    Public Class clsPluginSettings
        Inherits J2.myPropertyGridPropertiesClass

        Public Sub New()
        End Sub

        Private _SortOrder As Byte = 50
        Public Property SortOrder As Byte
            Set(value As Byte)
                ' CInt widens the Byte for IsBetween; since a Byte cannot be negative, only values
                ' above 99, such as 200, throw, and the old value is kept.
                If Not CInt(value).IsBetween(0, 99) Then
                    Throw New System.Exception("Sort Order value must be between 0 and 99")
                End If
                _SortOrder = value
            End Set
            Get
                Return _SortOrder
            End Get
        End Property

        Private _Enabled As Boolean = True
        Public Property Enabled As Boolean
            Set(value As Boolean)
                _Enabled = value
            End Set
            Get
                Return _Enabled
            End Get
        End Property

        <System.ComponentModel.DefaultValue("")>
        Property IBANNumber As String = ""

        <System.ComponentModel.DefaultValue("")>
        Property BICCode As String = ""

        Private _SubscriberID As String = Nothing
        <System.ComponentModel.DefaultValue("")>
        Public Property SubscriberID As String
            Set(value As String)
                value = value.ToUpper
                ' Upper-cased first, so lower-case input is stored in capitals; a value that fails
                ' the SafeTextStrict(11, 11) pattern throws FormatException and the earlier id
                ' remains.
                If Not System.Text.RegularExpressions.Regex.IsMatch(value, GetRegEx.SafeTextStrict(11, 11)) Then
                    Throw New System.FormatException("Subscriber ID is of an invalid format. Please check!")
                Else
                    _SubscriberID = value
                End If
            End Set
            Get
                Return _SubscriberID
            End Get
        End Property

        Private _DestinationDirectoryPath As String = Nothing
        <System.ComponentModel.DefaultValue(""), System.ComponentModel.Editor(GetType(J2.GenericFolderEditor), GetType(System.Drawing.Design.UITypeEditor))>
        Public Property DestinationDirectoryPath As String
            Set(value As String)
                _DestinationDirectoryPath = value
            End Set
            Get
                Return _DestinationDirectoryPath
            End Get
        End Property

        ''' <summary>
        ''' Has no DefaultValue attribute, so XmlSerializer writes it even when it holds its default
        ''' of True.
        ''' </summary>
        Property BatchBooking As Boolean = True

        ''' <summary>
        ''' An empty string returns default settings. Text is written as UTF-8, as SerializeToXML
        ''' reads it.
        ''' </summary>
        Public Shared Function DeserializeFromXML(ByVal XMLString As String) As clsPluginSettings
            Dim _XmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(clsPluginSettings))
            Dim _DeserializedSettings As clsPluginSettings = Nothing

            Using m As New System.IO.MemoryStream

                m.Write(System.Text.Encoding.UTF8.GetBytes(XMLString), 0, System.Text.Encoding.UTF8.GetByteCount(XMLString))
                m.Seek(0, System.IO.SeekOrigin.Begin)

                ' A stream of length 0 happens only for an empty input string, which yields a new
                ' object with default values.
                If m.Length > 0 Then
                    _DeserializedSettings = CType(_XmlSerializer.Deserialize(m), clsPluginSettings)
                Else
                    _DeserializedSettings = New clsPluginSettings
                End If

                m.Close()
            End Using

            Return _DeserializedSettings
        End Function

        Public Function SerializeToXML() As String
            Dim _SerializedSettingsString As String = ""
            Try
                Dim _XmlSerializer As New System.Xml.Serialization.XmlSerializer(Me.GetType)

                Using m As New System.IO.MemoryStream
                    _XmlSerializer.Serialize(m, Me)

                    m.Seek(0, System.IO.SeekOrigin.Begin)
                    _SerializedSettingsString = New System.IO.StreamReader(m, System.Text.Encoding.UTF8).ReadToEnd
                    m.Close()
                End Using

            Catch ex As Exception
                ' Any serialization failure leaves the result empty, and an empty string read back
                ' through DeserializeFromXML becomes default settings.
                System.Diagnostics.Debugger.Break()
            End Try
            Return _SerializedSettingsString
        End Function

    End Class
End Namespace
