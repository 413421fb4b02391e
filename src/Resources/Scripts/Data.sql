-- Rows every database needs. Each insert adds only what is missing, since this script runs at
-- every install and upgrade.

INSERT INTO [dbo].[System_Setting] ([SettingID], [CurrentValue], [DefaultValue])
SELECT s.[SettingID], NULL, NULL FROM (
	SELECT 'database.version' AS [SettingID]
	UNION ALL SELECT 'web.ui.framework.theme'
	UNION ALL SELECT 'web.ui.login.theme'
) AS s
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[System_Setting] AS ss WHERE ss.[SettingID] = s.[SettingID]);
GO

INSERT INTO [dbo].[Form_Type] ([CustomID])
SELECT t.[CustomID] FROM (
	SELECT 'canvas' AS [CustomID]
	UNION ALL SELECT 'designable'
	UNION ALL SELECT 'designable.list'
	UNION ALL SELECT 'list.data'
	UNION ALL SELECT 'event.history'
	UNION ALL SELECT 'process.manager'
) AS t
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[Form_Type] AS ft WHERE ft.[CustomID] = t.[CustomID]);
GO

INSERT INTO [dbo].[Form_Field_Type] ([CustomID])
SELECT t.[CustomID] FROM (
	SELECT 'data.boolean' AS [CustomID]
	UNION ALL SELECT 'data.datetime'
	UNION ALL SELECT 'data.decimal'
	UNION ALL SELECT 'data.int32'
	UNION ALL SELECT 'data.int64'
	UNION ALL SELECT 'data.string'
	UNION ALL SELECT 'list.multi.select'
	UNION ALL SELECT 'list.single.select'
	UNION ALL SELECT 'object.entity'
	UNION ALL SELECT 'object.user'
	UNION ALL SELECT 'entity.name'
	UNION ALL SELECT 'entity.description'
	UNION ALL SELECT 'entity.process'
) AS t
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[Form_Field_Type] AS ft WHERE ft.[CustomID] = t.[CustomID]);
GO

INSERT INTO [dbo].[Document_Type] ([Name], [IsDefault])
SELECT 'Document', 1
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[Document_Type] WHERE [IsDefault] = 1);
GO

INSERT INTO [dbo].[Query_Template] ([CustomID], [IsFileBased])
SELECT 'document', 0
WHERE NOT EXISTS (SELECT 1 FROM [dbo].[Query_Template] WHERE [CustomID] = 'document');
GO
