' Example: opens the boards, sets output port 1 and reads the inputs, reads A/D channels 1 and 2.
Imports USB_IO_Family

Module Program

    Sub Main()

        Dim io As New ioCtl
        Dim cnt As Integer

        cnt = io.openDevice()
        Console.WriteLine("boards: {0}", cnt)
        If cnt <= 0 Then
            Exit Sub
        End If

        ' The array loops stop at UBound-1, so Dim x(n) sends n entries.
        Dim outputs(1) As ioCtl.ST_CTL_OUTPUT
        Dim inputs As ioCtl.ST_CTL_INPUT
        outputs(0).Port = 1
        outputs(0).Data = &H5A
        If io.ctlOutIn(outputs, inputs) = ioCtl.ERR_NONE Then
            Console.WriteLine("port 1 set to 0x{0:x2}, inputs: {1}", outputs(0).Data, BitConverter.ToString(inputs.Data))
        End If

        Dim ad(2) As ioCtl.ST_CTL_AD
        ad(0).Chanel = 1
        ad(1).Chanel = 2
        If io.ctlADIn(ad) = ioCtl.ERR_NONE Then
            Console.WriteLine("A/D channel 1: {0}, channel 2: {1}", ad(0).AD, ad(1).AD)
        End If

        io.closeDevice()

    End Sub

End Module
