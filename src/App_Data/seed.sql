-- Rows the pages need before any voucher exists.
INSERT INTO basBaseData (sysOrgName) VALUES ('示範機關');

INSERT INTO codAccKindName (accKind, accKindName) VALUES ('1', '公務預算');
INSERT INTO codAccKindName (accKind, accKindName) VALUES ('2', '特別預算');

INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES ('INSP01', '憑證免送審設定', 'FrmInspectSetting.aspx', 'FunFlag=1');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES ('INSP02', '憑證免送審列印', 'FrmInspectSetting.aspx', 'FunFlag=2');
INSERT INTO sysMenu (PK_MnuNo, mnuName, mnuUrl, mnuMode) VALUES ('RPT08', '就地審計報表', 'FrmPrintInspect.aspx', 'RptFlag=8');
