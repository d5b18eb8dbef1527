UPDATE SiteSettings SET SiteName = 'SITE_NAME_VAL'
GO
SELECT SiteName FROM SiteSettings
GO
