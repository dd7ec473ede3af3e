-- The markup's own tables, in types that mean the same in T-SQL and in SQLite.
CREATE TABLE RKV.T_MARKUP_HEADER (
    UID uniqueidentifier NOT NULL PRIMARY KEY,
    DESCRIPTION nvarchar(1000) NULL,
    USERNAME nvarchar(200) NULL,
    LOGONNAME nvarchar(200) NULL,
    STATE nvarchar(20) NOT NULL,
    CRDAT datetime NULL,
    CRUID int NULL,
    CHDAT datetime NULL,
    CHUID int NULL,
    FILTER_GEWERK_ID nvarchar(50) NULL
);

CREATE TABLE RKV.T_MARKUP_LAYER (
    UID uniqueidentifier NOT NULL PRIMARY KEY,
    HEADER_UID uniqueidentifier NOT NULL,
    DWG_NAME nvarchar(1000) NULL,
    DWF_NAME nvarchar(1000) NULL,
    LAYER_NAME nvarchar(200) NULL,
    DATA image NULL,
    STATE nvarchar(20) NULL,
    CRDAT datetime NULL,
    CRUID int NULL,
    CHDAT datetime NULL,
    CHUID int NULL,
    IS_CHANGE bit NOT NULL DEFAULT 0,
    IS_COPY bit NOT NULL DEFAULT 0,
    IS_NEW bit NOT NULL DEFAULT 0,
    COMMENT nvarchar(4000) NULL,
    SORT_NUMBER int NULL
);

CREATE TABLE RKV.T_MARKUP_LAYER_DEBUG (
    LAYER_UID uniqueidentifier NULL,
    DEBUG_DATE datetime NULL,
    ELEMENT_NAME nvarchar(200) NULL,
    HANDLE nvarchar(50) NULL,
    BLOCKNAME nvarchar(200) NULL,
    RKVID nvarchar(100) NULL,
    PROPERTY_NAME nvarchar(200) NULL,
    OLD_VALUE nvarchar(4000) NULL,
    NEW_VALUE nvarchar(4000) NULL,
    OLD_ROTATION float NULL,
    NEW_ROTATION float NULL,
    IsDeleted bit NULL,
    OLD_X float NULL,
    OLD_Y float NULL,
    OLD_Z float NULL,
    NEW_X float NULL,
    NEW_Y float NULL,
    NEW_Z float NULL
);

CREATE TABLE RKV.Markup_Listenansicht (
    UserName nvarchar(200) NOT NULL,
    ProcessName nvarchar(200) NOT NULL,
    Spaltenname nvarchar(200) NOT NULL,
    [Key] nvarchar(50) NOT NULL,
    Value nvarchar(200) NULL
);
