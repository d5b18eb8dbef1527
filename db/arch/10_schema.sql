-- TALVITRAData_Arch: the archive holds the same tables and views as TALVITRAData (history pages read them there)
\ir ../10_tables.sql
\ir ../20_views.sql
