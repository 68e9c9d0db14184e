Namespace My.Resources

	' The project's resources (My\Resources.resx): ucserver, the database schema script ucserver.sql.
	<Global.Microsoft.VisualBasic.HideModuleName()>
	Friend Module Resources
		Private m_ResourceManager As Global.System.Resources.ResourceManager

		Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
			Get
				If m_ResourceManager Is Nothing Then m_ResourceManager = New Global.System.Resources.ResourceManager("UCServer.Resources", GetType(Resources).Assembly)
				Return m_ResourceManager
			End Get
		End Property

		Friend ReadOnly Property ucserver As String
			Get
				Return ResourceManager.GetString("ucserver")
			End Get
		End Property
	End Module

End Namespace
