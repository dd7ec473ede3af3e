-- Stand-in for the host database's tables that the markup library touches (only their used columns).
CREATE TABLE RKV.T_ITEMS_POINT (
    GEWERK_ID int NULL,
    CONFIG_ID int NULL,
    RKV_ID nvarchar(100) NULL,
    DWG_NAME nvarchar(1000) NULL,
    HANDLE nvarchar(50) NULL,
    LAYERNAME nvarchar(200) NULL,
    BL_NAME nvarchar(200) NULL,
    BL_LAYER nvarchar(200) NULL,
    X float NULL,
    Y float NULL,
    Z float NULL,
    SCALE_X float NULL,
    SCALE_Y float NULL,
    SCALE_Z float NULL,
    ROTATE float NULL,
    AREA_X1 float NULL,
    AREA_X2 float NULL,
    AREA_Y1 float NULL,
    AREA_Y2 float NULL,
    ATTRIBUTES nvarchar(4000) NULL,
    UPDATE_DATE nvarchar(8) NULL,
    UPDATE_TIME nvarchar(4) NULL,
    UPDATE_USER nvarchar(100) NULL,
    METADATA nvarchar(400) NULL,
    END_DATE nvarchar(8) NULL
);

CREATE TABLE RKV.T_ITEMS_AREA (
    GEWERK_ID int NULL,
    CONFIG_ID int NULL,
    RKV_ID nvarchar(100) NULL,
    DWG_NAME nvarchar(1000) NULL,
    HANDLE nvarchar(50) NULL,
    LAYERNAME nvarchar(200) NULL,
    AREA float NULL,
    AREA_X1 float NULL,
    AREA_X2 float NULL,
    AREA_Y1 float NULL,
    AREA_Y2 float NULL,
    ATTRIBUTES nvarchar(4000) NULL,
    UPDATE_DATE nvarchar(8) NULL,
    UPDATE_TIME nvarchar(4) NULL,
    UPDATE_USER nvarchar(100) NULL,
    METADATA nvarchar(400) NULL,
    END_DATE nvarchar(8) NULL
);

CREATE TABLE RKV.T_CONFIG_UEBERNAHME_DEFINITION (
    CONFIG_ID int NOT NULL,
    GEWERK_ID int NOT NULL,
    OBJECT_IDVAR nvarchar(100) NULL,
    OBJECT_IDVAR_HID nvarchar(100) NULL
);

CREATE TABLE fmsProjectWebPlan (
    PROJECT_ID int NOT NULL,
    DWF_NAME nvarchar(1000) NULL,
    END_DATE datetime NULL
);
