UPDATE SiteSettings SET SiteName = 'SITE_NAME_VAL'
GO
