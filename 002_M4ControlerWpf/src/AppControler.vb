' Boots the WPF application and decides which single main control the main window shows.
' StartApplication sets the culture, resources and implementation types while a splash window
' reports each step, then creates the main window and calls StartControlling. StartControlling
' hooks the menu request and DB definition change events and picks the first control. Every switch
' goes through ShowControl(IComponent), which keeps the shared currentControl field in step with
' the window; the other controls are created on first use and reused. The client control is built
' for the current DB definition and cached until that definition object changes.
Imports M4.DataAdapter
Imports M4LibWpf.DB
Imports M4LibWpf.Dialogs
Imports M4LibWpf.Common
Imports M4LibWpf.MainControls
Imports M4LibWpf.ExceptionControls
Imports M4.Exceptions
Imports M4.ApplicationModel
Imports M4View.Common
Imports M4View.Main
Imports M4View.Messaging
Imports System.Windows


Public Class AppControler
    ''' <summary>
    ''' The component the main window currently displays; ShowControl compares against it to skip
    ''' redundant swaps and clears the window before showing another one.
    ''' </summary>
    Private Shared currentControl As IComponent

    Public Shared Sub StartApplication()

        ' Set Startup Language
        FrameworkElement.LanguageProperty.OverrideMetadata(GetType(FrameworkElement),
                                                           New FrameworkPropertyMetadata(System.Windows.Markup.XmlLanguage.GetLanguage(M4.M4App.CurrentCulture.IetfLanguageTag)))
        ResourceAdapter.SetResources()

        M4.Tools.Resources.ImplementationType = GetType(ResourceWpf)

        ' Show Splash Screen
        Dim splashWindow As Window = New SplashWindow
        ' Progress text is set before the splash is shown, and each later SetCurrentProcess call
        ' also pumps the dispatcher so the splash can repaint between the synchronous startup
        ' steps.
        SetCurrentProcess("Application Startup")
        splashWindow.Show()

        ' Load Implementation Types
        SetCurrentProcess("Setting Implementation Types")
        ' These types are assigned before StartControlling runs, because the controls and
        ' ShowControl's error paths may already call MessageView or the dialogs.
        MessageView.ImplementationTypeWindow = GetType(MessageDialog)
        MessageView.ImplementationTypeControl = GetType(M4LibWpf.Controls.MessageControl)
        M4.Dialogs.FileDialogView.ImplementationType = GetType(FileDialog)
        ClipboardView.ImplementationType = GetType(ClipboardWpf)

        ' Load MainWindow
        SetCurrentProcess("Loading Main Window")
        ' Reading MainWindow creates the window on first access; registering it before components
        ' load makes every later MainWindow call target this same instance.
        Application.Current.MainWindow = MainWindow

        ' Load Components
        SetCurrentProcess("Loading Components")
        ' Runs before the window is shown, so the first control is already in place when the
        ' window appears.
        StartControlling()

        ' Show Main Window
        SetCurrentProcess("Showing Main Window")
        Application.Current.MainWindow.Show()
        SetCurrentProcess("Ready")

        ' Close Splash Screen
        splashWindow.Close()

    End Sub

    ''' <summary>
    ''' Publishes the step text in the app properties, then yields to the dispatcher so bound UI can
    ''' refresh while startup keeps the UI thread busy.
    ''' </summary>
    Private Shared Sub SetCurrentProcess(ByVal message As String)
        M4.M4App.AppProperties.CurrentProcess = message
        DoEvents()
    End Sub


    ''' <summary>
    ''' Invokes an empty delegate synchronously at Background priority; Invoke returns only after
    ''' pending higher-priority work such as rendering and input has run. Any exception is
    ''' swallowed, so a progress refresh cannot abort startup.
    ''' </summary>
    Public Shared Sub DoEvents()
        Try
            Application.Current.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Background, New System.Threading.ThreadStart(AddressOf DoEventsDoNothing))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deliberately empty target used only to give the dispatcher a Background-priority item to
    ''' wait for.
    ''' </summary>
    Private Shared Sub DoEventsDoNothing()

    End Sub

    ' Layer Controlers *******************************************************************************************************************************************
    Public Shared Sub StartControlling()

        ' AddHandler does not check for duplicates, so StartControlling is meant to run once; a
        ' second call would make each event run its handler twice.
        AddHandler SharedView.MainControlsView.MainControlRequest, AddressOf ShowControl
        AddHandler M4.M4App.DBDefinitionChanged, AddressOf OnM4AppDBDefinitionChanged

        ' Until usage has been accepted, only AcceptUsageControl is shown and no DB definition is
        ' selected.
        If M4.M4App.UserSettings.UsageAccepted Then
            ShowInitialControl()
        Else
            ShowControl(AcceptUsageControl)
        End If

    End Sub

    Private Shared Sub ShowInitialControl()
        ' With 0 complete definitions the user lands on StartControl; with exactly 1 it is
        ' preselected and the client opens at once; with 2 or more the selector is shown and its
        ' menu item is checked.
        Select Case M4.M4App.CompleteDBDefinitions.Count
            Case 0
                ShowControl(StartControl)
            Case 1
                ' Autoselect DB Definition for easier user experience
                SharedView.BindingView.SetSelectedDBDefinition(M4.M4App.CompleteDBDefinitions(0))
                ShowClientControl()
            Case Else
                ShowControl(DBDefinitionSelectorControl)
                SharedView.MainControlsView.SetCheckedMenuItem(MainControlType.DBDefinitionSelection)
        End Select

    End Sub

    ''' <summary>
    ''' Maps a menu request to a control. SystemDBDefinitions and CommandModelEditor have no control
    ''' here and only show an error message; unknown values are reported as a StandardException.
    ''' </summary>
    Public Shared Sub ShowControl(ByVal mainControlType As MainControlType)
        Select Case mainControlType
            Case MainControlType.Start
                ShowControl(StartControl)
            Case MainControlType.UserDBDefinitions
                ShowControl(UserDBDefinitionsControl)
            Case MainControlType.DBDefinitionSelection
                ShowControl(DBDefinitionSelectorControl)
            Case MainControlType.SystemDBDefinitions
                MessageView.Show("Unexpected MainControlType: " & mainControlType.ToString, MessageSeverity.Error)
            Case MainControlType.CommandModelEditor
                MessageView.Show("Unexpected MainControlType: " & mainControlType.ToString, MessageSeverity.Error)
            Case MainControlType.Client
                ShowClientControl()
            Case MainControlType.About
                ShowControl(AboutControl)
            Case MainControlType.Options
                ShowControl(OptionsControl)
            Case Else
                MessageView.Show(New M4.Exceptions.StandardException("Unexpected MainControlType: " & mainControlType.ToString))
        End Select
    End Sub

    Public Shared Sub ShowControl(ByVal control As IComponent)
        Try
            ' A request for the instance already shown returns at once, so the window is not
            ' cleared and refilled.
            If control Is currentControl Then Exit Sub

            ' currentControl is reset before ShowComponent, so if showing the new control throws,
            ' it no longer refers to the removed control.
            If Not currentControl Is Nothing Then
                MainWindow.ClearCurrentControl()
                currentControl = Nothing
            End If

            MainWindow.ShowComponent(control)
            currentControl = control

        Catch ex As Exception
            ' On failure an error message control takes the window and becomes current, so a later
            ' request for the failed control is not treated as already shown and is retried.
            Dim controlName As String
            If control Is Nothing Then controlName = "[Nothing]" Else controlName = control.ToString
            Dim messageControl As IMessageControl = MessageView.GetControl("Exception loading " & controlName & ":" & vbCrLf, ex)
            MainWindow.ShowComponent(messageControl)
            currentControl = messageControl
        End Try

    End Sub

    ' MainWindow *************************************************************************************************************************************************
    Private Shared WithEvents _MainWindow As MainWindow

    ''' <summary>
    ''' Created on first access and kept for the application's lifetime; the WithEvents field wires
    ''' OnMainWindowClosing to this instance.
    ''' </summary>
    Public Shared ReadOnly Property MainWindow() As MainWindow
        Get
            If _MainWindow Is Nothing Then _MainWindow = New MainWindow()

            Return _MainWindow
        End Get
    End Property


    Private Shared Sub OnMainWindowClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles _MainWindow.Closing

        ' Every close attempt asks for confirmation, with the application name inserted into the
        ' question text.
        Dim result As MessageResult = MessageView.Show(M4.Tools.Resources.GetString("NounClosingApplication"),
                                                       M4.Tools.Resources.GetString("QustCloseObject", "[Object]", M4.M4App.AppProperties.AppName),
                                                       MessageButtons.YesNo)

        If result = MessageResult.Yes Then
            If Not clientControl Is Nothing Then
                ' e.Cancel is handed to the client control's OnClosing; if no client control was
                ' ever built, the window simply closes.
                clientControl.OnClosing(e.Cancel)
            End If
        Else
            ' Any answer other than Yes keeps the window open.
            e.Cancel = True
        End If

    End Sub

    ' StartControl ***********************************************************************************************************************************************
    ''' <summary>
    ''' Shared instance of the StartControl starting the application.
    ''' </summary>
    ''' <returns>The shared instance of the StartControl.</returns>
    Private Shared _StartControl As StartControl

    ''' <summary>
    ''' Like the other control properties below, creates the control once and returns that instance
    ''' afterwards, so its state survives switching away and back.
    ''' </summary>
    Private Shared ReadOnly Property StartControl() As StartControl
        Get
            If _StartControl Is Nothing Then _StartControl = New StartControl()

            Return _StartControl
        End Get
    End Property

    ' AcceptUsageControl *****************************************************************************************************************************************
    ''' <summary>
    ''' Shared instance of the AcceptUsageControl starting the application. [Not yet accepted].
    ''' </summary>
    ''' <returns>The shared instance of the AcceptUsageControl.</returns>
    Private Shared _AcceptUsageControl As AcceptUsageControl

    Private Shared ReadOnly Property AcceptUsageControl() As AcceptUsageControl
        Get
            If _AcceptUsageControl Is Nothing Then _AcceptUsageControl = New AcceptUsageControl()

            Return _AcceptUsageControl
        End Get
    End Property

    ' UserDBDefinitionsControl **********************************************************************************************************************************
    ''' <summary>
    ''' Shared instance of the UserDBDefinitionsControl
    ''' </summary>
    Private Shared _UserDBDefinitionsControl As UserDBDefinitionsControl

    Private Shared ReadOnly Property UserDBDefinitionsControl() As UserDBDefinitionsControl
        Get
            If _UserDBDefinitionsControl Is Nothing Then _UserDBDefinitionsControl = New UserDBDefinitionsControl()

            Return _UserDBDefinitionsControl
        End Get
    End Property

    ' DBDefinitionsSelectorControl
    '*************************************************************************************************
    Private Shared _DBDefinitionSelectorControl As DBDefinitionSelectorControl

    Private Shared ReadOnly Property DBDefinitionSelectorControl() As DBDefinitionSelectorControl
        Get
            If _DBDefinitionSelectorControl Is Nothing Then _DBDefinitionSelectorControl = New DBDefinitionSelectorControl()
            Return _DBDefinitionSelectorControl
        End Get
    End Property

    ' AboutControl **********************************************************************************************************************************************
    ''' <summary>
    ''' Shared instance of the AboutControl
    ''' </summary>
    Private Shared _AboutControl As AboutControl

    Private Shared ReadOnly Property AboutControl() As AboutControl
        Get
            If _AboutControl Is Nothing Then _AboutControl = New AboutControl()

            Return _AboutControl
        End Get
    End Property

    ' OptionsControl********************************************************************************************************
    Private Shared _OptionsControl As OptionsControl

    Private Shared ReadOnly Property OptionsControl() As OptionsControl
        Get
            If _OptionsControl Is Nothing Then _OptionsControl = New OptionsControl()
            Return _OptionsControl
        End Get
    End Property

    ' MyApp *******************************************************************************************************************************************************
    Private Shared clientControl As IComponent

    ''' <summary>
    ''' A change to Nothing is ignored, leaving the current control on screen.
    ''' </summary>
    Private Shared Sub OnM4AppDBDefinitionChanged()
        If M4.M4App.DBDefinition IsNot Nothing Then
            ' Could be that existing locks are newly not valid ...
            M4.M4App.EditLockAdapter.TryClearExpiredLocks()
            M4.M4App.OpenLockAdapter.TryClearExpiredLocks()
            ' Rebuilds and shows the client for the new definition, since it differs from
            ' activeDBDefinition.
            ShowClientControl()
        End If
    End Sub

    Private Shared Sub ShowClientControl()
        Try

            ' The client is rebuilt only when none exists or the definition object differs by
            ' reference from the one it was built for. If GetClientControl returns Nothing,
            ' clientControl stays Nothing, so the next call with the same definition tries again.
            If clientControl Is Nothing OrElse activeDBDefinition IsNot M4.M4App.DBDefinition Then
                clientControl = GetClientControl()
                activeDBDefinition = M4.M4App.DBDefinition
            End If

            ' Nothing means GetClientControl has already shown a DB test or About control instead.
            If clientControl IsNot Nothing Then
                ShowControl(clientControl)
                SharedView.MainControlsView.SetCheckedMenuItem(MainControlType.Client)
            End If

        Catch ex As Exception
            ' Any exception from building or showing the client is displayed in a
            ' ClientExceptionControl rather than propagated.
            ShowControl(New ClientExceptionControl(New MessageData(ex)))
        End Try

    End Sub

    ''' <summary>
    ''' The definition the cached clientControl was built for; compared by reference in
    ''' ShowClientControl.
    ''' </summary>
    Private Shared activeDBDefinition As DBDefinition = Nothing

    ''' <summary>
    ''' Order matters: definition check, DB test, app model load, licence check, session open,
    ''' component model checks, user roles, then the component. Hard failures throw; a failed DB
    ''' test or missing licence shows a control and returns Nothing.
    ''' </summary>
    Private Shared Function GetClientControl() As IComponent
        If M4.M4App.DBDefinition Is Nothing Then Throw New StandardException("No Database definition found.") With {.Severity = ExceptionSeverity.Error}

        ' DBTest
        Dim dbTestResult As TestResult = M4.M4App.DBAdapter.Test()
        ' A failed connection test displays its details and returns Nothing instead of throwing,
        ' so ShowClientControl shows nothing further.
        If dbTestResult.Result <> TestResultType.Success Then
            ShowControl(New DBTestExceptionControl(dbTestResult))
            Return Nothing
        End If

        ' Go on with Client ApplicationModel
        Try
            M4.M4App.ClientAppModel = AppModelDataAdapter.ReadLiveAppModel(M4.M4App.DBDefinition)
        Catch ex As StandardException
            ' Read failures are raised to Error severity before propagating to ShowClientControl.
            ex.Severity = ExceptionSeverity.Error
            Throw ex
        End Try

        ' Open a Session
        If Not M4.App.LicensingInfo.Info.IsLicensed Then
            ' Unlicensed use shows the About control; no session is opened and no client is built.
            ShowControl(AboutControl)
            Return Nothing
        End If

        ' The session opens before the component model checks, so those checks can throw after a
        ' session is already open.
        M4.M4App.Session.OpenSession()

        ' Technical Checks
        If M4.M4App.ClientAppModel.ComponentModel Is Nothing Then Throw New StandardException("No Component Model defined.") With {.Severity = ExceptionSeverity.Error}
        If M4.M4App.ClientAppModel.ComponentModel.ClientControl Is Nothing OrElse M4.M4App.ClientAppModel.ComponentModel.ClientControl.IsEmpty Then Throw New StandardException("No Client Control defined.") With {.Severity = ExceptionSeverity.Error}

        ' UserRoles
        If M4.M4App.ClientAppModel.GroupReaderObject IsNot Nothing Then
            ' Only role keys that the app model defines are added to UserRoles; other keys
            ' returned for the user are ignored.
            For Each roleKey As String In M4.M4App.ClientAppModel.GroupReaderObject.GetRoles(M4.M4App.UserFullName)
                If M4.M4App.ClientAppModel.Roles.RoleKeys.Contains(roleKey) Then
                    M4.M4App.UserRoles.Add(M4.M4App.ClientAppModel.Roles.GetRole(roleKey))
                End If
            Next
        End If

        ' Return the client control
        Dim component As IComponent = M4.M4App.ClientAppModel.ComponentModel.ClientComponentObject
        ' Thrown as an ApplicationException, which ShowClientControl catches and displays.
        If component Is Nothing Then Throw New ApplicationException("ClientControl could not be loaded.")
        Return component

    End Function

End Class
