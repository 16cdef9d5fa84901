' Stand-in for the J2 helper library, which no registry serves: only the members the plug-ins use.
Imports System.Runtime.CompilerServices

Namespace J2

    Public Module StringExtensions
        <Extension>
        Public Function FormatWith(format As String, ParamArray args() As Object) As String
            Return String.Format(format, args)
        End Function

        ''' <summary>The first length characters, or the whole string when it is shorter.</summary>
        <Extension>
        Public Function Left(value As String, length As Integer) As String
            Return If(value.Length > length, value.Substring(0, length), value)
        End Function

        <Extension>
        Public Function IsNullOrEmpty(value As String) As Boolean
            Return String.IsNullOrEmpty(value)
        End Function
    End Module

    Public Module AssemblyExtensions
        <Extension>
        Public Function LastWriteTime(assembly As Reflection.Assembly) As Date
            Return IO.File.GetLastWriteTime(assembly.Location)
        End Function

        <Extension>
        Public Function AssemblyVersion(assembly As Reflection.Assembly) As Version
            Return assembly.GetName.Version
        End Function
    End Module

    Public Module ComparableExtensions
        ''' <summary>True when value lies between min and max, both included.</summary>
        <Extension>
        Public Function IsBetween(Of T As IComparable(Of T))(value As T, min As T, max As T) As Boolean
            Return value.CompareTo(min) >= 0 AndAlso value.CompareTo(max) <= 0
        End Function
    End Module

    Public Module J2Errors
        ''' <summary>An error meant for the user, with a message that says what is wrong.</summary>
        Public Class myAppException
            Inherits Exception

            Public Sub New(message As String)
                MyBase.New(message)
            End Sub
        End Class
    End Module

    Namespace J2RegEx
        Public Module GetRegEx
            ''' <summary>An anchored pattern: min to max letters or digits and nothing else.</summary>
            Public Function SafeTextStrict(min As Integer, max As Integer) As String
                Return "^[A-Za-z0-9]{" & min & "," & max & "}$"
            End Function
        End Module
    End Namespace

    ''' <summary>The text that stands for an enum value, read back by GetStringReference.</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class StringReferenceAttribute
        Inherits Attribute

        Public ReadOnly Property Value As String

        Public Sub New(value As String)
            Me.Value = value
        End Sub
    End Class

    Public Module EnumExtensions
        <Extension>
        Public Function GetStringReference(value As [Enum]) As String
            Dim field = value.GetType.GetField(value.ToString)
            Return CType(Attribute.GetCustomAttribute(field, GetType(StringReferenceAttribute)), StringReferenceAttribute).Value
        End Function
    End Module

    ''' <summary>Base of the settings classes that the host shows in its property grid.</summary>
    Public Class myPropertyGridPropertiesClass
    End Class

    ''' <summary>Lets the property grid pick a folder for a path setting.</summary>
    Public Class GenericFolderEditor
        Inherits Drawing.Design.UITypeEditor

        Public Overrides Function GetEditStyle(context As ComponentModel.ITypeDescriptorContext) As Drawing.Design.UITypeEditorEditStyle
            Return Drawing.Design.UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(context As ComponentModel.ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
            Using dialog As New Windows.Forms.FolderBrowserDialog With {.SelectedPath = CStr(value)}
                Return If(dialog.ShowDialog = Windows.Forms.DialogResult.OK, dialog.SelectedPath, value)
            End Using
        End Function
    End Class

End Namespace
