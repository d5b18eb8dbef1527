UPDATE SiteSettings SET SiteName = 'SITE_NAME_VAL'
GO
EXEC sp_dropserver 'OLD_MACHINE_NAME'
GO
EXEC sp_addserver 'MACHINE_NAME', 'local'
GO
