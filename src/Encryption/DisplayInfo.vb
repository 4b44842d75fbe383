Namespace Encryption
''' <summary>
''' This Class gives the size of the desktop's primary screen.
''' </summary>
Friend NotInheritable Class DisplayInfo

    Friend NotInheritable Class Desktop

        ''' <summary>
        ''' The primary screen, whose Bounds give its Width and Height
        ''' </summary>
        Protected Friend Shared ReadOnly Property Screen() As System.Windows.Forms.Screen
            Get
                Return System.Windows.Forms.Screen.PrimaryScreen
            End Get
        End Property
    End Class
End Class

End Namespace
