-- reports/peachrpt.mdb: report text store
CREATE TABLE Store (
  UID INTEGER PRIMARY KEY AUTOINCREMENT, ReportText TEXT COLLATE NOCASE DEFAULT ''
);
-- column report definitions read by GenerateXLReport.GenerateXLData, one row per column in ColOrder
CREATE TABLE RptCols (
  RptName TEXT COLLATE NOCASE DEFAULT '', ColOrder DOUBLE DEFAULT 0, Field TEXT COLLATE NOCASE DEFAULT '', Text TEXT COLLATE NOCASE DEFAULT '',
  Format TEXT COLLATE NOCASE DEFAULT '', Width DOUBLE DEFAULT 0, Total BOOLEAN DEFAULT 0, Border BOOLEAN DEFAULT 0,
  Formula TEXT COLLATE NOCASE DEFAULT '', RowNumber DOUBLE DEFAULT 0
);
