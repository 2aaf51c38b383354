' Opens and closes an authenticated session with the Robot kernel through a challenge-response
' exchange. PROT_OpenSession gets a session id and a random value from the server, hashes them,
' and sends the hash back. PROT_CloseSession ends the session with the same module-level id, so it
' belongs after a successful open.
Imports RobotOM

Module Prot
    ''' <summary>
    ''' Filled by Hello during the open and reused by the close, which is the only state the two
    ''' calls share.
    ''' </summary>
    Dim IDSession As Long
    Public Sub PROT_OpenSession(ByRef TheRobot As RobotApplication) 'Zaciatok protekcie
        Dim mServerIDRnd As Long
        ' Get server id
        Dim strServerID As String
        Dim RobotKernel As RobotAppKernel = TheRobot.Kernel
        If Not RobotKernel Is Nothing Then
            With RobotKernel
                ' Get random number from server
                .AuthenticateService.Hello("Tester LocalSolve", IDSession, mServerIDRnd, strServerID)
                Dim Hash As New clsRKernelHash
                Dim strPassword As String
                ' Calculate hash
                strPassword = Hash.Hash(mServerIDRnd, strServerID)
                ' Send hash to the Robot application
                .AuthenticateService.OpenSession(IDSession, strPassword)
            End With
        End If

    End Sub
    Public Sub PROT_CloseSession(ByRef TheRobot As RobotApplication) 'Koniec protekcie
        Dim RobotKernel As RobotAppKernel = TheRobot.Kernel
        If Not RobotKernel Is Nothing Then
            RobotKernel.AuthenticateService.CloseSession(IDSession)
        End If
    End Sub
End Module
