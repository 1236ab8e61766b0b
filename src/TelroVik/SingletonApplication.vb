Imports System.Threading
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports System.Reflection

Namespace TelroVik
''' <summary>
''' Keeps one running instance per entry-assembly name. Later launches pass their arguments to the
''' first instance over an IPC remoting channel and then return without starting a message loop.
''' </summary>
Public Module SingletonApplication
#Region " Delegates "
Public Delegate Sub ApplicationInstanceStartHandler(Sender As Object, e As ApplicationInstanceStartEventArgs)
#End Region

#Region " Public Methods "
' A call to this method should be made at the point when the original instance 
' needs to be identified - typically in the Main of the application
Public Sub Run()
    If SingletonApplication.IsFirstInstance Then
        SingletonApplication.SetupMainInstance()
        ' Exit may already have been called by an ApplicationInstanceStart handler raised inside
        ' SetupMainInstance, before any message loop exists, so the loop is skipped in that case.
        If Not _Exit Then System.Windows.Forms.Application.Run()
        SingletonApplication.ReleaseMainInstance()
    Else
        SingletonApplication.DeferToMainInstance()
    End If
End Sub
Public Sub Run(Context As System.Windows.Forms.ApplicationContext)
    If SingletonApplication.IsFirstInstance Then
        SingletonApplication.SetupMainInstance()
        If Not _Exit Then System.Windows.Forms.Application.Run(Context)
        SingletonApplication.ReleaseMainInstance()
    Else
        SingletonApplication.DeferToMainInstance()
    End If
End Sub
Public Sub Run(Form As System.Windows.Forms.Form)
    If SingletonApplication.IsFirstInstance Then
        SingletonApplication.SetupMainInstance()
        If Not _Exit Then
            ' _Form is set only in the first instance and only by the Form overloads, so
            ' DataReceived restores a window only in those cases.
            _Form = Form
            System.Windows.Forms.Application.Run(_Form)
        End If
        SingletonApplication.ReleaseMainInstance()
    Else
        SingletonApplication.DeferToMainInstance()
    End If
End Sub
Public Sub Run(Args As String())
    If SingletonApplication.IsFirstInstance Then
        SingletonApplication.SetupMainInstance(Args)
        If Not _Exit Then System.Windows.Forms.Application.Run()
        SingletonApplication.ReleaseMainInstance()
    Else
        SingletonApplication.DeferToMainInstance(Args)
    End If
End Sub
Public Sub Run(Args As String(), Context As System.Windows.Forms.ApplicationContext)
    If SingletonApplication.IsFirstInstance Then
        SingletonApplication.SetupMainInstance(Args)
        If Not _Exit Then System.Windows.Forms.Application.Run(Context)
        SingletonApplication.ReleaseMainInstance()
    Else
        SingletonApplication.DeferToMainInstance(Args)
    End If
End Sub
Public Sub Run(Args As String(), Form As System.Windows.Forms.Form)
    Run(Args, Form, False)
End Sub
Public Sub Run(Args As String(), Form As System.Windows.Forms.Form, ActivateFormOnSecondInstance As Boolean)
    If SingletonApplication.IsFirstInstance Then
        SingletonApplication.SetupMainInstance(Args)
        If Not _Exit Then
            _Form = Form
            _Activate = ActivateFormOnSecondInstance
            System.Windows.Forms.Application.Run(_Form)
        End If
        SingletonApplication.ReleaseMainInstance()
    Else
        SingletonApplication.DeferToMainInstance(Args)
    End If
End Sub
Public Sub [Exit]()
    _Exit = True
    System.Windows.Forms.Application.Exit()
End Sub
#End Region

#Region " Public Events "
Public Event ApplicationInstanceStart As ApplicationInstanceStartHandler
#End Region

#Region " Private Fields "
''' <summary>
''' The entry assembly's name, with the session's number, is used for both the mutex and the IPC
''' port name, so any two programs with the same assembly name in one session share a single
''' instance. The port name is seen by every session, the mutex by its own only.
''' </summary>
Private ReadOnly _CommonName As String = Assembly.GetEntryAssembly.GetName.Name & "." & Process.GetCurrentProcess.SessionId
Private _Mutex As Mutex = Nothing
Private _Channel As IChannel = Nothing
Private _Form As System.Windows.Forms.Form = Nothing
Private _Activate As Boolean = False
Private _Exit As Boolean = False
#End Region

#Region " Private Methods "
Private Function IsFirstInstance() As Boolean
    ' The "Local\" prefix scopes the mutex to the current session, so each user session gets its
    ' own first instance.
    _Mutex = New Mutex(False, "Local\" & _CommonName)
    ' A zero timeout makes WaitOne return at once: True means this process now owns the mutex, and
    ' False means another process already holds it.
    If Not _Mutex.WaitOne(TimeSpan.Zero, False) Then Return False
    ' Where a named mutex is kept to one process (Mono), the channel tells instead: it cannot be
    ' opened while another process holds it.
    Try
        _Channel = New IpcChannel(_CommonName)
    Catch ex As TargetInvocationException
        Return False
    End Try
    Return True
End Function

Private Sub SetupMainInstance()
    SetupMainInstance(New String() {})
End Sub

Private Sub SetupMainInstance(Args As String())
    ' Create the remoting channel on the port that other instances connect to
    If _Channel Is Nothing Then _Channel = New IpcChannel(_CommonName)
    ChannelServices.RegisterChannel(_Channel, False)
    ' SingleCall creates a new listener for every remote call. The listener keeps no state and
    ' only forwards to this module.
    RemotingConfiguration.RegisterWellKnownServiceType( _
        GetType(SingletonApplicationListener), SingletonApplicationListener.URI, _
        WellKnownObjectMode.SingleCall)

    ' Call the OnApplicationInstanceStart with the initial arguments
    OnApplicationInstanceStart(New ApplicationInstanceStartEventArgs(Args))
End Sub

Private Sub ReleaseMainInstance()
    ' The channel is unregistered before the mutex is released, so a process that next wins the
    ' mutex can open a channel under the same port name.
    ChannelServices.UnregisterChannel(_Channel)
    _Mutex.ReleaseMutex()
    _Mutex.Close()
End Sub

Private Sub DeferToMainInstance()
    DeferToMainInstance(New String() {})
End Sub

Private Sub DeferToMainInstance(Args As String())
    ' Register the known type within this process
    Dim uri As String = "ipc://" & _CommonName & "/" & SingletonApplicationListener.URI
    RemotingConfiguration.RegisterWellKnownClientType( _
        GetType(SingletonApplicationListener), uri)
    Dim listener As SingletonApplicationListener = DirectCast( _
        RemotingServices.Connect(GetType(SingletonApplicationListener), uri), _
        SingletonApplicationListener)

    ' In the first process this call runs on a remoting worker thread, not the UI thread, and so
    ' do the event handlers it raises.
    listener.SendData(Args)
End Sub

Friend Sub DataReceived(Args As String())
    If (_Form IsNot Nothing) Then
        ' If we want to activate the form, then restore and bring it to the front, on its own thread
        If _Activate Then
            _Form.Invoke(Sub()
                             _Form.Activate()
                             If _Form.WindowState = System.Windows.Forms.FormWindowState.Minimized Then
                                 _Form.WindowState = System.Windows.Forms.FormWindowState.Normal
                             End If
                         End Sub)
        End If
    End If

    OnApplicationInstanceStart(New ApplicationInstanceStartEventArgs(Args))
End Sub

Private Sub OnApplicationInstanceStart(e As ApplicationInstanceStartEventArgs)
    ' Sender is always Nothing because a module has no instance to pass.
    RaiseEvent ApplicationInstanceStart(Nothing, e)
End Sub
#End Region
End Module

Friend Class SingletonApplicationListener
    Inherits MarshalByRefObject
#Region " URI Constant "
    ''' <summary>
    ''' This must match the object name used when the service is registered and when clients
    ''' connect.
    ''' </summary>
    Public Const URI As String = "SingletonApplicationListener"
#End Region

#Region " Methods "
    Public Sub SendData(Args As String())
        SingletonApplication.DataReceived(Args)
    End Sub
#End Region
End Class

Public Class ApplicationInstanceStartEventArgs
    Inherits EventArgs
#Region " Constructors "
    Public Sub New()
        MyClass.New(New String() {})
    End Sub
    Public Sub New(Args As String())
        ' The array is kept as given, not copied, and Nothing is stored unchanged.
        _Args = Args
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Args As String()
        Get
            Return _Args
        End Get
    End Property
#End Region

#Region " Private fields "
    Private _Args As String()
#End Region
End Class
End Namespace
