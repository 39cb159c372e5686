Imports System

Public Module ConstGen

				Public Const DAT_FILE_NAME As String = "DataRoot.Ini"
		Public Const S_DATA As String = "Data"
		Public Const K_DATAROOT As String = "DataRoot"

		Public Const LIC_FILE_NAME As String = "Effector.lic"
		Public Const S_LICENCE As String = "Licence"
		Public Const K_LOCKID As String = "LockId"
		Public Const K_KEY As String = "Key"
		
		Public Const GENLOG_FILE_NAME As String = "Effector#.txt"

		Public Const CONF_DIR As String = "Config"
		Public Const RES_DIR As String = "Resources"
		Public Const SCRIPT_DIR As String = "Script"
		Public Const TEMP_DIR As String = "Temp"
		Public Const MSG_DIR As String = "Messages"


		''' <summary>
		''' Each option is a separate bit, so options combine with Or. SUPERVISOR is bit 0, value 1.
		''' </summary>
		Public Enum KEY_OPT As UInt32
			SUPERVISOR = 1 << 0
		End Enum

End Module
