-- TOGODB: 暗号化キー（KBN 0=システム 1=入力ファイル 2=出力ファイル 3=フォルダ、CRPTKEY は固定キーで暗号化、TKYOENDD は適用終了日 yyyyMMdd）
CREATE TABLE T92UA_CTRL2 (
    KBN      INT            NOT NULL,
    CRPTKEY  VARBINARY(256) NOT NULL,
    TKYOENDD INT            NOT NULL
);
