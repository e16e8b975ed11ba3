Imports System.Runtime.InteropServices
Imports System.Text
Imports IntraSell_Net_Base

''' <summary>MQTT-Client über libmosquitto: abonniert die Befehle eines Mandanten und sendet Nachrichten.</summary>
Public Class ucMqttSubscriber
    Inherits UserControl

    ''' <summary>
    ''' Raised on libmosquitto's network thread, not the window's thread; cmdtyp is the last segment
    ''' of the topic.
    ''' </summary>
    Public Event NewCommandDetected(cmdtyp As String, payload As String)
    Public Property Mandant As String

    Private Delegate Sub ConnectCallback(mosq As IntPtr, obj As IntPtr, rc As Integer)
    Private Delegate Sub MessageCallback(mosq As IntPtr, obj As IntPtr, message As IntPtr)
    Private Const MosquittoLib = "libmosquitto.so.1"
    <DllImport(MosquittoLib)> Private Shared Function mosquitto_lib_init() As Integer
    End Function
    <DllImport(MosquittoLib)> Private Shared Function mosquitto_new(id As String, <MarshalAs(UnmanagedType.I1)> cleanSession As Boolean, obj As IntPtr) As IntPtr
    End Function
    <DllImport(MosquittoLib)> Private Shared Sub mosquitto_connect_callback_set(mosq As IntPtr, callback As ConnectCallback)
    End Sub
    <DllImport(MosquittoLib)> Private Shared Sub mosquitto_message_callback_set(mosq As IntPtr, callback As MessageCallback)
    End Sub
    <DllImport(MosquittoLib)> Private Shared Function mosquitto_connect(mosq As IntPtr, host As String, port As Integer, keepalive As Integer) As Integer
    End Function
    <DllImport(MosquittoLib)> Private Shared Function mosquitto_loop_start(mosq As IntPtr) As Integer
    End Function
    <DllImport(MosquittoLib)> Private Shared Function mosquitto_subscribe(mosq As IntPtr, mid As IntPtr, topic As String, qos As Integer) As Integer
    End Function
    <DllImport(MosquittoLib)> Private Shared Function mosquitto_publish(mosq As IntPtr, mid As IntPtr, topic As String, payloadlen As Integer, payload As Byte(), qos As Integer, <MarshalAs(UnmanagedType.I1)> retain As Boolean) As Integer
    End Function
    <DllImport(MosquittoLib)> Private Shared Function mosquitto_disconnect(mosq As IntPtr) As Integer
    End Function
    <DllImport(MosquittoLib)> Private Shared Function mosquitto_loop_stop(mosq As IntPtr, <MarshalAs(UnmanagedType.I1)> force As Boolean) As Integer
    End Function
    <DllImport(MosquittoLib)> Private Shared Sub mosquitto_destroy(mosq As IntPtr)
    End Sub

    Private mosq As IntPtr
    Private topicFilter As String
    ''' <summary>
    ''' The delegates are kept in fields so the garbage collector cannot collect them while native
    ''' code still holds the function pointers registered in Konfiguriere.
    ''' </summary>
    Private ReadOnly onConnect As ConnectCallback = AddressOf Connected
    Private ReadOnly onMessage As MessageCallback = AddressOf Received
    Private ReadOnly LabelStatus As New Label With {.Dock = DockStyle.Fill, .Text = "MQTT: nicht verbunden"}

    Public Sub New()
        Controls.Add(LabelStatus)
    End Sub

    ''' <summary>
    ''' Drops any previous connection and creates a clean-session client. It registers the callbacks
    ''' before connecting, then starts the background loop; the subscription itself happens in
    ''' Connected.
    ''' </summary>
    Public Sub Konfiguriere(clientName As String, mandant As String, topicFilter As String)
        Me.Mandant = mandant
        Me.topicFilter = topicFilter
        Dim settings As New ClassSettings
        Dim host = settings.Read("MQTT_host")
        Dim port = CInt(settings.Read("MQTT_port"))
        Trennen()
        mosquitto_lib_init()
        mosq = mosquitto_new(clientName, True, IntPtr.Zero)
        mosquitto_connect_callback_set(mosq, onConnect)
        mosquitto_message_callback_set(mosq, onMessage)
        ' The keepalive is 60 seconds; a nonzero rc leaves the failure on the status label and
        ' throws to the caller without starting the loop.
        Dim rc = mosquitto_connect(mosq, host, port, 60)
        If rc <> 0 Then
            LabelStatus.Text = $"MQTT: keine Verbindung zu {host}:{port}"
            Throw New InvalidOperationException($"MQTT-Verbindung zu {host}:{port} fehlgeschlagen (rc {rc})")
        End If
        mosquitto_loop_start(mosq)
        LabelStatus.Text = $"MQTT: verbunden mit {host}:{port}, {topicFilter}"
        ModuleLog.Log($"MQTT verbunden mit {host}:{port}, abonniert {topicFilter}")
    End Sub

    Private Sub Connected(m As IntPtr, obj As IntPtr, rc As Integer)
        ' Subscribing with QoS 1 on each successful connect renews the subscription when the loop
        ' reconnects, because a clean session does not keep it.
        If rc = 0 Then mosquitto_subscribe(m, IntPtr.Zero, topicFilter, 1)
    End Sub

    Private Sub Received(m As IntPtr, obj As IntPtr, message As IntPtr)
        Try
            ' Reads the native message struct at pointer-size offsets: the topic pointer follows
            ' the first field, then come the payload pointer and the payload length.
            Dim topic = Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(message, IntPtr.Size))
            ' The bound is length minus one, so an empty payload gives a zero-length array and the
            ' copy below is skipped.
            Dim data(Marshal.ReadInt32(message, 3 * IntPtr.Size) - 1) As Byte
            If data.Length > 0 Then Marshal.Copy(Marshal.ReadIntPtr(message, 2 * IntPtr.Size), data, 0, data.Length)
            Dim payload = Encoding.UTF8.GetString(data)
            ModuleLog.Log($"Empfangen {topic}: {payload}")
            ' Only the text after the last slash is passed as the command; for example,
            ' t_query/api/rechnungsanfrage gives rechnungsanfrage. A topic without a slash is
            ' passed whole, since LastIndexOf returns -1.
            RaiseEvent NewCommandDetected(topic.Substring(topic.LastIndexOf("/"c) + 1), payload)
        Catch ex As Exception
            ' Exceptions, including those thrown by event handlers, are logged here and do not
            ' escape into native code.
            ModuleMessages.HandleAppError(ex, "MQTT-Empfang")
        End Try
    End Sub

    Public Sub SendMessage(topic As String, payload As String)
        Dim data = Encoding.UTF8.GetBytes(payload)
        ' QoS 1 and no retain; a nonzero rc throws, so the log line below only records messages
        ' that libmosquitto accepted.
        Dim rc = mosquitto_publish(mosq, IntPtr.Zero, topic, data.Length, data, 1, False)
        If rc <> 0 Then Throw New InvalidOperationException($"MQTT-Senden an {topic} fehlgeschlagen (rc {rc})")
        ModuleLog.Log($"Gesendet {topic}: {payload}")
    End Sub

    Private Sub Trennen()
        ' Clearing the field first makes a repeated call return here, for example from
        ' Konfiguriere and then again from Dispose.
        If mosq = IntPtr.Zero Then Return
        Dim m = mosq
        mosq = IntPtr.Zero
        mosquitto_disconnect(m)
        ' A callback may wait for the window's thread (Invoke): keep it pumping until the loop has stopped.
        Dim stopped = Threading.Tasks.Task.Run(Sub() mosquitto_loop_stop(m, False))
        Do Until stopped.Wait(20)
            Application.DoEvents()
        Loop
        ' The handle is destroyed only after the loop thread has stopped, so no callback can still
        ' be using it.
        mosquitto_destroy(m)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        Trennen()
        MyBase.Dispose(disposing)
    End Sub
End Class
