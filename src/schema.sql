-- The product tables that the import reads and writes. Run inside the product database.
CREATE TABLE IF NOT EXISTS med_item_hdr (
    mih_item_code VARCHAR(50) NOT NULL PRIMARY KEY,
    mih_item_name VARCHAR(200) NOT NULL
) DEFAULT CHARSET = utf8mb4;

CREATE TABLE IF NOT EXISTS med_unicode_item_hdr (
    MUIH_ITEM_CODE VARCHAR(50),
    MUIH_MED_ITEM_NAME VARCHAR(200),
    MUIH_UNICODE_ITEM_NAME VARCHAR(400),
    MUIH_ITEM_HEXA_CODE VARCHAR(1600),
    MUIH_UNICODE_lANGUAGE VARCHAR(100)
) DEFAULT CHARSET = utf8mb4;
