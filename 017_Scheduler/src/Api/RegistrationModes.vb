Namespace Global.HomeSeerAPI

    Partial Public Class Enums

        ''' <summary>
        ''' Licence state of the program or of a plug-in, as clsRegister.GetRegistrationStatus and
        ''' IHSApplication.PluginLicenseMode report it. The callers spell the same states in several
        ''' ways; names that mean the same state share one value, so every caller compares alike:
        ''' 0 no licence found (also the value of an unset variable), 1 trial running, 2 licensed,
        ''' 3 trial over, 4 ready to be licensed, 5 more installs than the licence allows,
        ''' 6 full licence of the FULL_FOR_CYNOREL kind, 7 no registration needed.
        ''' </summary>
        Public Enum REGISTRATION_MODES
            REG_UNREG = 0
            Unregistered = 0
            E_UNLICENSED = 0
            UNKNOWN = 0
            License_Needed = 0
            REGISTER_REQUIRED = 0

            REG_TRIAL = 1
            Trial = 1
            TIME_LIMITED_TRIAL = 1
            TRIAL_STARTING = 1
            E_TRIAL = 1

            REG_REGISTERED = 2
            REG_LICENSED = 2
            Licensed = 2
            Registered = 2
            FULL_REGISTERED = 2
            E_LICENSED = 2

            Expired = 3
            TRIAL_EXPIRED = 3

            E_READY = 4

            REG_OVERUSE = 5

            FULL_FOR_CYNOREL = 6

            REGISTER_FREE = 7
        End Enum

    End Class

End Namespace
