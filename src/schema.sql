create table 銘柄 (コード varchar(16), 名称 varchar(64), 市場 varchar(32), 拡張子付コード varchar(16), 単元株数 integer, 日付 datetime, 始値 bigint, 高値 bigint, 安値 bigint, 終値 bigint, 出来高 bigint, 調整係数 double);
create table 日足 (コード varchar(16), 日付 datetime, 始値 bigint, 高値 bigint, 安値 bigint, 終値 bigint, 出来高 bigint, 調整係数 double);
