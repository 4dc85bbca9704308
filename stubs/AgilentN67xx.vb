' A plain stand-in for the instrument's driver and for the instrument, not the real ones:
' the folder that N67XX_INSTRUMENT_DIR names plays the instrument at any resource.
Public Class AgilentN67xx
    Friend Folder As String
    Public ReadOnly Property Identity As New Identity
    Public ReadOnly Property Files As New Files(Me)
    Public ReadOnly Property Utility As New Utility(Me)

    Public ReadOnly Property Initialized As Boolean
        Get
            Return Folder IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Only ResourceName is used, and only in the error text; IdQuery, Reset and OptionString are
    ''' ignored, while an IVI driver's Initialize uses them to check the instrument's identity,
    ''' reset it and apply options.
    ''' </summary>
    Public Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String)
        Dim dir As String = Environment.GetEnvironmentVariable("N67XX_INSTRUMENT_DIR")
        If Not IO.Directory.Exists(dir) Then Throw New IO.IOException("No instrument at " & ResourceName & ": N67XX_INSTRUMENT_DIR names no folder")
        Folder = IO.Path.GetFullPath(dir)
    End Sub

    Public Sub Close()
        Folder = Nothing
    End Sub
End Class

Public Class Identity
    Public ReadOnly Property Identifier As String = "N67xxStandIn"
    Public ReadOnly Property Revision As String = "1.0"
    Public ReadOnly Property Description As String = "Stand-in driver; a local folder plays the instrument"
End Class

Public Class Files
    Private ReadOnly driver As AgilentN67xx
    Private contents() As Byte
    Private position As Integer

    Friend Sub New(driver As AgilentN67xx)
        Me.driver = driver
    End Sub

    Public Function GetSize(Name As String) As Integer
        Return CInt(New IO.FileInfo(Find(Name)).Length)
    End Function

    Public Function ReadFirst(Name As String, ByRef Data() As Byte, ChunkSize As Integer) As Integer
        contents = IO.File.ReadAllBytes(Find(Name))
        position = 0
        Return ReadNext(Data, ChunkSize)
    End Function

    Public Function ReadNext(ByRef Data() As Byte, ChunkSize As Integer) As Integer
        Data = contents.Skip(position).Take(ChunkSize).ToArray()
        position += Data.Length
        Return Data.Length
    End Function

    Private Function Find(Name As String) As String
        Dim path As String = IO.Path.Combine(driver.Folder, Name)
        If IO.File.Exists(path) Then Return path
        Dim message As String = "File name not found: " & Name
        driver.Utility.AddError(-256, message)
        Throw New IO.FileNotFoundException(message)
    End Function
End Class

Public Class Utility
    Private ReadOnly driver As AgilentN67xx

    Friend Sub New(driver As AgilentN67xx)
        Me.driver = driver
    End Sub

    Private ReadOnly Property QueueFile As String
        Get
            Return IO.Path.Combine(driver.Folder, "error-queue")
        End Get
    End Property

    Public Sub ErrorQuery(ByRef ErrorCode As Integer, ByRef ErrorMessage As String)
        Dim entries As String() = If(IO.File.Exists(QueueFile), IO.File.ReadAllLines(QueueFile), {})
        If entries.Length = 0 Then
            ErrorCode = 0
            ErrorMessage = "No error"
            Return
        End If
        Dim parts As String() = entries(0).Split(","c, 2)
        ErrorCode = CInt(parts(0))
        ErrorMessage = parts(1)
        IO.File.WriteAllLines(QueueFile, entries.Skip(1))
    End Sub

    Friend Sub AddError(ErrorCode As Integer, ErrorMessage As String)
        IO.File.AppendAllLines(QueueFile, {ErrorCode & "," & ErrorMessage})
    End Sub
End Class
