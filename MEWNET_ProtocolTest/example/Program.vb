' Opens COM<n>, n the first argument, writes a number, a text and an internal relay, reads each
' back, prints them and the four ExceptionCount values, and closes the port.
Module Program
    Sub Main(args As String())
        Dim plc As New MEWNET_ProtocolTest.mewnet()
        plc.Serial_Open(CInt(args(0)))
        plc.mbk_dt_out(1234, 100, MEWNET_ProtocolTest.mewnet.Size.Wrd)
        Console.WriteLine("DT100 = " & plc.mbk_dt_in(100, MEWNET_ProtocolTest.mewnet.Size.Wrd))
        plc.mbk_write_str("HELLO PLC", 200)
        Console.WriteLine("DT200 text = " & plc.mbk_read_str(200))
        plc.rio_on(5)
        Console.WriteLine("R5 = " & plc.rio_sw(5))
        Console.WriteLine("ExceptionCount Tmout " & plc.ExceptionCount_Tmout & ", Bcc " & plc.ExceptionCount_Bcc &
                          ", Res " & plc.ExceptionCount_Res & ", Misc " & plc.ExceptionCount_Misc)
        plc.Serial_Close()
    End Sub
End Module
