' Stand-in for System.Messaging (MSMQ), for this machine only: the installer builds against the
' real assembly, and this one takes its place at run time (put its folder on MONO_PATH). It keeps
' each queue as a file of "name=value" lines (path, label, permissions, Authenticate,
' UseJournalQueue, read filter) in the folder that the MSMQ_FOLDER environment variable names.
Namespace System.Messaging

    Public Enum MessageQueueAccessRights
        FullControl = &HF003F
    End Enum

    Public Class MessagePropertyFilter
        Private ReadOnly Queue As MessageQueue

        Friend Sub New(ByVal queue As MessageQueue)
            Me.Queue = queue
        End Sub

        Public WriteOnly Property CorrelationId() As Boolean
            Set(ByVal value As Boolean)
                Queue.Write("ReadFilter.CorrelationId", value.ToString())
            End Set
        End Property
    End Class

    Public Class MessageQueue
        Private ReadOnly QueuePath As String

        Public Sub New(ByVal path As String)
            QueuePath = path
        End Sub

        Private Shared Function StoreFile(ByVal path As String) As String
            Dim folder = Environment.GetEnvironmentVariable("MSMQ_FOLDER")
            If String.IsNullOrEmpty(folder) Then Throw New InvalidOperationException("MSMQ_FOLDER is not set")
            Return IO.Path.Combine(folder, Uri.EscapeDataString(path.TrimStart("."c, "\"c).ToLowerInvariant()) & ".queue")
        End Function

        Public Shared Function Exists(ByVal path As String) As Boolean
            Return File.Exists(StoreFile(path))
        End Function

        ''' <summary>
        ''' An existing file is rewritten with only its Path line, dropping any other settings; the
        ''' real MessageQueue.Create throws a MessageQueueException when the queue already exists.
        ''' </summary>
        Public Shared Function Create(ByVal path As String) As MessageQueue
            Directory.CreateDirectory(IO.Path.GetDirectoryName(StoreFile(path)))
            File.WriteAllLines(StoreFile(path), {"Path=" & path})
            Return New MessageQueue(path)
        End Function

        Private Function Settings() As Dictionary(Of String, String)
            Dim values As New Dictionary(Of String, String)
            For Each line In File.ReadAllLines(StoreFile(QueuePath))
                values(line.Substring(0, line.IndexOf("="c))) = line.Substring(line.IndexOf("="c) + 1)
            Next
            Return values
        End Function

        Friend Sub Write(ByVal name As String, ByVal value As String)
            Dim values = Settings()
            values(name) = value
            Dim lines As New List(Of String)
            For Each pair In values
                lines.Add(pair.Key & "=" & pair.Value)
            Next
            File.WriteAllLines(StoreFile(QueuePath), lines)
        End Sub

        Public Sub SetPermissions(ByVal user As String, ByVal rights As MessageQueueAccessRights)
            Write("Permission." & user, rights.ToString())
        End Sub

        ''' <summary>
        ''' Label, Authenticate and UseJournalQueue can only be set here; the real class also lets
        ''' them be read back.
        ''' </summary>
        Public WriteOnly Property Label() As String
            Set(ByVal value As String)
                Write("Label", value)
            End Set
        End Property

        Public WriteOnly Property Authenticate() As Boolean
            Set(ByVal value As Boolean)
                Write("Authenticate", value.ToString())
            End Set
        End Property

        Public WriteOnly Property UseJournalQueue() As Boolean
            Set(ByVal value As Boolean)
                Write("UseJournalQueue", value.ToString())
            End Set
        End Property

        Public ReadOnly Property MessageReadPropertyFilter() As MessagePropertyFilter
            Get
                Return New MessagePropertyFilter(Me)
            End Get
        End Property
    End Class

End Namespace
