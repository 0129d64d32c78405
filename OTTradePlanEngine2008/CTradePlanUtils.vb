''' <summary>
''' Gives fixed storage locations for templates: a TradePlans folder under the application path, the
''' .ott extension and a table name.
''' </summary>
Friend Class CTradePlanUtils

	Friend Shared ReadOnly Property TemplatePath() As String
		Get
            TemplatePath = OTUtility2008.modAppUtils.AppPath() & "\TradePlans\"
		End Get
	End Property

	Friend Shared ReadOnly Property TemplateExtension() As String
		Get
			TemplateExtension = ".ott"
		End Get
	End Property

	Friend Shared ReadOnly Property TemplateTableName() As String
		Get
			TemplateTableName = "TemplateData"
		End Get
	End Property
End Class
