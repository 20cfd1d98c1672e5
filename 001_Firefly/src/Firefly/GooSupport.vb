' Two hidden integer parameters carry a pin-mode choice that the user picks from the parameter's
' context menu and that is saved with the document. Each menu handler sets one mode flag, clears
' the others and expires the solution so downstream components recompute with the new mode. Write
' stores the flags under named keys and Read restores the defaults and then loads those keys. The
' second class offers the Digital and Servo modes only.
Namespace Firefly

#Region "Variable Parameters"


#End Region

#Region "Parameters"


    Public Class IntegerParameter_PWM
        Inherits Grasshopper.Kernel.Parameters.Param_Integer

        ''' <summary>
        ''' Mode flags. Each menu handler sets one of them and clears the rest, and a new parameter
        ''' starts in Digital mode.
        ''' </summary>
        Private m_PWM As Boolean = False
        Private m_Servo As Boolean = False
        Private m_Digital As Boolean = True

        Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
            Get
                Return Grasshopper.Kernel.GH_Exposure.hidden
            End Get
        End Property

        ''' <summary>
        ''' The setter changes only this flag and leaves the other two alone, so code that sets it
        ''' directly does not get the one-mode-only behaviour of the menu.
        ''' </summary>
        Property PWM() As Boolean
            Get
                Return m_PWM
            End Get
            Set(value As Boolean)
                m_PWM = value
            End Set
        End Property


        Property Servo() As Boolean
            Get
                Return m_Servo
            End Get
            Set(value As Boolean)
                m_Servo = value
            End Set
        End Property

        Property Digital() As Boolean
            Get
                Return m_Digital
            End Get
            Set(value As Boolean)
                m_Digital = value
            End Set
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{6AF6ECCA-7B98-4450-91A3-BFAFBE2C2DCC}")
            End Get
        End Property

        '' Context menu extra items
        Public Overrides Sub AppendAdditionalMenuItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)

            ' The last argument ticks the item whose flag is currently set, so the menu reflects
            ' the active mode; the True before it enables the item.
            Menu_AppendItem(iMenu, "Digital", AddressOf Menu_DigitalClicked, True, Digital)
            Menu_AppendItem(iMenu, "PWM", AddressOf Menu_PWMClicked, True, PWM)
            Menu_AppendItem(iMenu, "Servo", AddressOf Menu_ServoClicked, True, Servo)
            ' The separator keeps these mode items apart from the standard items that the base
            ' call appends below.
            Menu_AppendSeparator(iMenu)

            '' You must still call the base class in order to get all the standard menu options set up.
            MyBase.AppendAdditionalMenuItems(iMenu)

        End Sub

        Private Sub Menu_DigitalClicked(ByVal sender As Object, ByVal e As EventArgs)

            m_Digital = True
            m_PWM = False
            m_Servo = False
            ' Recomputes with the new flags, so components reading this parameter see the change
            ' straight away rather than on the next solution.
            ExpireSolution(True)

        End Sub

        Private Sub Menu_PWMClicked(ByVal sender As Object, ByVal e As EventArgs)

            m_PWM = True
            m_Digital = False
            m_Servo = False
            ExpireSolution(True)

        End Sub

        Private Sub Menu_ServoClicked(ByVal sender As Object, ByVal e As EventArgs)

            m_Servo = True
            m_PWM = False
            m_Digital = False
            ExpireSolution(True)

        End Sub


        Private Sub Menu_StepperClicked(ByVal sender As Object, ByVal e As EventArgs)

            m_Servo = False
            m_PWM = False
            m_Digital = False
            ExpireSolution(True)

        End Sub

        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean

            ' These key names must match those in Read. The base Write runs afterwards so the
            ' parameter's standard data is saved as well.
            writer.SetBoolean("PWM_State", m_PWM)
            writer.SetBoolean("Servo_State", m_Servo)
            writer.SetBoolean("Digital_State", m_Digital)
            Return MyBase.Write(writer)
        End Function

        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' Restores the same defaults a new instance has before the stored values are tried, so
            ' flags from an earlier read do not carry over into this one.
            m_PWM = False
            m_Servo = False
            m_Digital = True
            reader.TryGetBoolean("PWM_State", m_PWM)
            reader.TryGetBoolean("Servo_State", m_Servo)
            reader.TryGetBoolean("Digital_State", m_Digital)
            Return MyBase.Read(reader)
        End Function

    End Class


    ''' <summary>
    ''' Same mode scheme as the PWM parameter but without a PWM option, and it uses the same key
    ''' names for the two flags they share.
    ''' </summary>
    Public Class IntegerParameter_Servo
        Inherits Grasshopper.Kernel.Parameters.Param_Integer

        ''' <summary>
        ''' A new parameter starts in Digital mode. Each of the two menu handlers sets one flag and
        ''' clears the other.
        ''' </summary>
        Private m_Servo As Boolean = False
        Private m_Digital As Boolean = True

        Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
            Get
                Return Grasshopper.Kernel.GH_Exposure.hidden
            End Get
        End Property

        Property Servo() As Boolean
            Get
                Return m_Servo
            End Get
            Set(value As Boolean)
                m_Servo = value
            End Set
        End Property

        Property Digital() As Boolean
            Get
                Return m_Digital
            End Get
            Set(value As Boolean)
                m_Digital = value
            End Set
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{47fbe4b3-8a31-48ee-b439-d993489551b9}")
            End Get
        End Property

        '' Context menu extra items

        Public Overrides Sub AppendAdditionalMenuItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)

            ' Each item is ticked when its flag is set, so the menu shows which of the two modes
            ' is active.
            Menu_AppendItem(iMenu, "Digital", AddressOf Menu_DigitalClicked, True, Digital)
            Menu_AppendItem(iMenu, "Servo", AddressOf Menu_ServoClicked, True, Servo)
            Menu_AppendSeparator(iMenu)

            '' You must still call the base class in order to get all the standard menu options set up.
            MyBase.AppendAdditionalMenuItems(iMenu)

        End Sub


        Private Sub Menu_DigitalClicked(ByVal sender As Object, ByVal e As EventArgs)

            m_Digital = True
            m_Servo = False
            ExpireSolution(True)

        End Sub

        Private Sub Menu_ServoClicked(ByVal sender As Object, ByVal e As EventArgs)

            m_Servo = True
            m_Digital = False
            ExpireSolution(True)

        End Sub

        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean

            ' These keys match the ones Read tries, and they match the PWM parameter's keys for
            ' the same flags.
            writer.SetBoolean("Servo_State", m_Servo)
            writer.SetBoolean("Digital_State", m_Digital)
            Return MyBase.Write(writer)
        End Function

        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' Resets to the Digital default before the stored flags are tried.
            m_Servo = False
            m_Digital = True
            reader.TryGetBoolean("Servo_State", m_Servo)
            reader.TryGetBoolean("Digital_State", m_Digital)
            Return MyBase.Read(reader)
        End Function

    End Class


#End Region

End Namespace
