' An example host that stands in for the payroll program that loads the plug-ins: it finds them in
' EPaymentsMalta.dll, keeps their settings in files, shows their settings grid and has them write
' payment files.
Imports System.ComponentModel
Imports System.IO
Imports IBSPI
Imports J2BasePI

Module Host

    ''' <summary>
    ''' SettingsFolder is built from the working directory, not the folder of the exe, so settings
    ''' files land wherever Host is started from. OnSettingsAction creates the folder at the first
    ''' save.
    ''' </summary>
    Private ReadOnly SettingsFolder As String = Path.Combine(Environment.CurrentDirectory, "settings")

    ''' <summary>
    ''' The settings dialog and the folder picker of the property grid are WinForms dialogs, which
    ''' need a single-threaded apartment.
    ''' </summary>
    <STAThread>
    Function Main(args As String()) As Integer
        ' The plug-ins are loaded and get their handlers before the arguments are read, so even
        ' the usage text can list their class names.
        Dim plugins = LoadPlugins()
        ' The plug-in is matched on its bare class name, without namespace. For example, "Host pay
        ' BOV data.xml" picks the class named BOV. A name that matches nothing leaves Nothing,
        ' which falls through to the usage text.
        Dim plugin = If(args.Length > 1, plugins.FirstOrDefault(Function(p) p.GetType.Name = args(1)), Nothing)

        If args.Length = 1 AndAlso args(0) = "list" Then
            For Each p In plugins.OrderBy(Function(x) x.SortOrder)
                Console.WriteLine($"{p.GetType.Name}: {p.Name}")
                Console.WriteLine($"  UID {p.UID}, Enabled {p.Enabled}, SortOrder {p.SortOrder}, version {p.AboutVersion}")
                ' This cast holds for every loaded plug-in because LoadPlugins keeps only types
                ' that are assignable to iEPayments.
                Dim payments = CType(p, iEPayments)
                Console.WriteLine($"  IBAN '{payments.IBAN}', BIC '{payments.BIC}'")
                Console.WriteLine($"  Logo {p.Logo.Width}x{p.Logo.Height}, menu: {String.Join(", ", p.ContextMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text))}")
            Next
            Return 0
        ElseIf args.Length = 2 AndAlso args(0) = "settings" AndAlso plugin IsNot Nothing Then
            ' Single needs exactly one item with the text "Settings" and throws otherwise. What
            ' the click does is up to the plug-in; its events come back into ShowSettings and
            ' OnSettingsAction.
            plugin.ContextMenuStrip.Items.Cast(Of ToolStripItem).Single(Function(i) i.Text = "Settings").PerformClick()
            Return 0
        ElseIf args.Length = 3 AndAlso args(0) = "pay" AndAlso plugin IsNot Nothing Then
            Try
                Dim payments = CType(plugin, iEPayments)
                ' A payment file that fails to load and an exception from the plug-in both end as
                ' exit code 1, as a False result does.
                payments.PaymentData = XElement.Load(args(2))
                Dim written = payments.GenerateEPaymentFile
                Console.WriteLine($"GenerateEPaymentFile: {written}")
                ' ?. prints an empty name instead of throwing when the plug-in has set no file.
                Console.WriteLine($"EPaymentFile: {payments.EPaymentFile?.FullName}")
                Return If(written, 0, 1)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Return 1
            End Try
        End If

        ' Exit codes are 0 on success, 1 when paying fails and 2 here, for an unknown command or a
        ' class name that matched no plug-in.
        Console.WriteLine("usage: Host list | settings <ClassName> | pay <ClassName> <payment data file>")
        Console.WriteLine($"plug-ins: {String.Join(", ", plugins.Select(Function(p) p.GetType.Name))}")
        Return 2
    End Function

    ''' <summary>Every public class in EPaymentsMalta.dll that implements iEPayments, with the host's handlers on.</summary>
    Private Function LoadPlugins() As List(Of iJ2BasePI)
        ' The library is loaded from the exe's base directory, unlike the settings, which use the
        ' current directory.
        Dim library = Reflection.Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EPaymentsMalta.dll"))
        Dim plugins As New List(Of iJ2BasePI)
        ' IsClass leaves out interfaces that derive from iEPayments. GetExportedTypes gives only
        ' public types.
        For Each pluginType In library.GetExportedTypes.Where(Function(t) t.IsClass AndAlso GetType(iEPayments).IsAssignableFrom(t))
            Dim plugin = CType(Activator.CreateInstance(pluginType), iJ2BasePI)
            AddHandler plugin.SettingsAction, AddressOf OnSettingsAction
            AddHandler plugin.PropertyGridSettings, AddressOf ShowSettings
            plugins.Add(plugin)
        Next
        Return plugins
    End Function

    ''' <summary>Keeps each setting in settings/ClassName.SettingName.xml; "" (the defaults) until one is saved.</summary>
    Private Sub OnSettingsAction(sender As iJ2BasePI, e As PluginSettingsEventArgs)
        ' The file is keyed by the bare class name and the setting name, so classes of the same
        ' name in different namespaces would share a file. For example, class BOV and setting name
        ' X give settings/BOV.X.xml.
        Dim file = Path.Combine(SettingsFolder, $"{sender.GetType.Name}.{e.SettingName}.xml")
        ' Every action other than GetSetting is treated as a save.
        If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.GetSetting Then
            e.SettingValue = If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        Else
            Directory.CreateDirectory(SettingsFolder)
            ' WriteAllText replaces the whole file each time. A later GetSetting returns exactly
            ' this text.
            IO.File.WriteAllText(file, e.SettingValue)
            Console.WriteLine($"Saved {file}")
        End If
    End Sub

    ''' <summary>Shows the settings in a property grid; OK keeps the edits.</summary>
    Private Sub ShowSettings(settings As Object, e As CancelEventArgs)
        ' Using disposes the form and all three controls. The grid edits the settings object in
        ' place.
        Using dialog As New Form With {.Text = "Settings", .Width = 480, .Height = 420},
              grid As New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = settings},
              ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom},
              cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            ' Docking runs from the last control added to the first. Cancel therefore takes the
            ' bottom edge, OK sits above it, and the grid fills what is left.
            dialog.Controls.AddRange({grid, ok, cancel})
            dialog.AcceptButton = ok
            dialog.CancelButton = cancel
            ' Any result but OK, including closing the window, sets Cancel. The plug-in reads that
            ' flag to decide whether to keep the edits.
            e.Cancel = dialog.ShowDialog <> DialogResult.OK
        End Using
    End Sub

End Module
