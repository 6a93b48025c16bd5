-- The project's data source LiteInvoiceNew2024 (SQLite here): the host creates it from this file.
create table dbo_开票流水 (ID integer primary key autoincrement, 开票流水单号 text, 日期 date, 方向 text, 单位编号 text, 单位名称 text, 状态 text, 备注 text);
create table dbo_开票流水明细表 (ID integer primary key autoincrement, 开票流水单号 text, 发票号码 text, 品名 text, 单价 double, 数量 double, 金额 double, 状态 text, 抵扣状态 text);
create table dbo_钱款流水 (ID integer primary key autoincrement, 流水单号 text, 日期 date, 流水方向 text, 流水方式 text, 单位编号 text, 单位名称 text, 流水金额 double, 开票流水单号 text, 选中 text, 状态 text, 应收款状态 text, 经手人 text, 备注 text);
create table dbo_单位信息 (ID integer primary key autoincrement, 单位编号 text, 单位名称 text, 联系人 text);
create table 抵扣流水 (ID integer primary key autoincrement, 抵扣流水单号 text, 抵扣日期 date, 单位编号 text, 单位名称 text, 发票号码 text, 发票日期 date, 品名 text, 单价 double, 数量 double, 金额 double);
create table 表格样式 (ID integer primary key autoincrement, 表名 text, 样式 text, 是否启用 boolean);
