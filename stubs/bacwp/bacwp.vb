' Stand-in for the BACnet write tool bacwp.exe. It reaches no BACnet network: for the eight numeric
' arguments the service passes (device, object type, instance, property, priority, index, tag,
' value) it prints the write and "Acknowledged!"; for anything else, an error line without it.
Imports System.Globalization

Module bacwp

    Function Main(ByVal args() As String) As Integer
        Dim number As Double
        If args.Length <> 8 OrElse Not args.All(Function(a) Double.TryParse(a, NumberStyles.Float, CultureInfo.InvariantCulture, number)) Then
            Console.WriteLine("bacwp: error: expected device object-type instance property priority index tag value")
            Return 1
        End If
        Console.WriteLine("WriteProperty device " & args(0) & " object " & args(1) & ":" & args(2) & " property " & args(3) &
                          " priority " & args(4) & " index " & args(5) & " tag " & args(6) & " value " & args(7))
        Console.WriteLine("Acknowledged!")
        Return 0
    End Function

End Module
