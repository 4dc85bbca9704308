Imports Agilent.AgilentN67xx.Interop

Module Module1

    Private driver As AgilentN67xx

    Sub Main()
        Dim session As AgilentN67xx
        ' Create the IVIDCPwr driver object
        session = New AgilentN67xx
        Dim bw As System.IO.BinaryWriter

        Try
            ' Display the IVI Identity
            Console.Write("Identifier: " & session.Identity.Identifier & vbCrLf)
            Console.Write("Revision: " & session.Identity.Revision & vbCrLf)
            Console.Write("Description: " & session.Identity.Description & vbCrLf)

            Console.Write("Initializing... ")
            session.Initialize("GPIB0::20::INSTR", False, True, "Cache=true,InterchangeCheck=false,QueryInstrStatus=true,Simulate=false")

            ' If the initialization failed, a IVI Type Library Exception is thrown, 
            ' and the program goes to the Catch block to print the error information. 
            ' If we get to this point it is safe to assume that the driver is initialized.
            ' (If the initialization failed, execution would never reach this point.)
            Console.Write("Done." & vbCrLf)


            Dim actual As Integer
            Dim totalActual As Integer
            Dim fileData() As Byte
            Dim i As Integer
            Dim j As Integer
            Dim filename As String
            Dim arrayOfBytesRead() As Byte
            Dim fileSize As Integer
            Dim chunkSize As Integer
            chunkSize = 1024
            'set the file name variable = to file name e.g. "C:\Program Files\SCPI\setups\default.dlog
            filename = "default.dlog"
            i = 0 'set index of file to 0


            fileSize = session.Files.GetSize(filename)
            'size array 1 byte bigger than byte array
            ReDim arrayOfBytesRead(fileSize)
            totalActual = 0
            actual = session.Files.ReadFirst(filename, fileData, chunkSize)

            j = 0
            ' The For loop leaves j equal to actual, so the chunk loop below appends at the next
            ' free index. After a full first chunk it starts at 1024.
            For j = 0 To actual - 1
                arrayOfBytesRead(j) = fileData(j)
            Next j


            totalActual = actual
            ' A chunk shorter than chunkSize ends the loop. A 2500-byte file reads 1024, 1024,
            ' then 452 bytes. A file that is an exact multiple of 1024 needs one more read that
            ' returns 0.
            Do
                actual = session.Files.ReadNext(fileData, chunkSize)
                If actual > 0 Then
                    For i = 0 To actual - 1
                        arrayOfBytesRead(j) = fileData(i)
                        j = j + 1
                    Next i
                End If
                totalActual = totalActual + actual

            Loop While (actual = chunkSize)
            ' FileMode.Create overwrites any local file of the same name in the working directory.
            bw = New System.IO.BinaryWriter(System.IO.File.Open(filename, IO.FileMode.Create))
            ' Only totalActual bytes are written, so the spare element left by ReDim never reaches
            ' the file.
            bw.Write(arrayOfBytesRead, 0, totalActual)
            bw.Close()

            ReadInstrumentError(session)

        Catch excep As System.Exception
            Console.WriteLine()
            Console.WriteLine("Exception Error:")
            Console.WriteLine("  " & excep.Message)

        End Try

        ' If the IVI DCPwr driver is initialized, close it.
        ' Otherwise, the driver remains locked by VISA.
        If session.Initialized Then
            Console.WriteLine()
            Console.WriteLine("Closing initialized driver...")
            session.Close()

        End If

        Console.WriteLine()
        Console.Write("Done - Press Enter to Exit ")
        Console.ReadLine()


    End Sub

    Private Sub ReadInstrumentError(ByVal agDrvr As AgilentN67xx)

        ' Reads the instrument error queue of the program high level 
        ' instrument.

        Dim errVal As Long = 999
        Dim errMess As String

        ' errVal starts nonzero so the queue is read at least once. The loop ends on the first
        ' query that returns 0.
        While errVal <> 0

            agDrvr.Utility.ErrorQuery(errVal, errMess)
            Console.Write(vbCrLf & "ErrorQuery: " & errVal & ", " & errMess)

        End While
        Console.WriteLine()

    End Sub

End Module
