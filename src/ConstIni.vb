Imports System

''' <summary>
''' Section (S_) and key (K_) names in Effector.ini. Renaming one stops existing files' values from
''' being read.
''' </summary>
Module ConstIni

		Public Const INI_FILE_NAME As String = "Effector.ini"
		Public Const S_GENERAL As String = "General"
		Public Const K_LICENCE As String = "Licence"
		Public Const K_MESSAGES As String = "Messages"
		Public Const K_INSTANCES As String = "Instances"
		Public Const K_PREPROC As String = "PreProc"
		Public Const K_POSTPROC As String = "PostProc"
		Public Const K_MACHINESTATE As String = "MachineState"
		Public Const K_INITLUA As String = "InitLua"
		Public Const K_PLUGINNAME As String = "PluginName"
		Public Const K_WINPLACE As String = "WinPlace"

		Public Const S_LANGUAGES As String = "Languages"
		Public Const S_REDIS As String = "Redis"
		Public Const K_ENABLED As String = "Enabled"
		Public Const K_DBINDEX As String = "DbIndex"

		Public Const S_NC As String = "NC"
		Public Const K_NC_SIMULATE As String = "NcSimulate"

        Public Const K_MACHINE As String = "Machine"

End Module
