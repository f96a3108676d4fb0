-- Stand-in for the host's empty call-history database template (ContactCache), in SQLite form.
-- The device writes one row per call (FirstWriteCall) and reads them newest first (FirstGetCalls).
CREATE TABLE [Calls] (
    [Id] INTEGER PRIMARY KEY,
    [Start] DATETIME,
    [Duration] INTEGER,
    [CallerTel] TEXT,
    [CalledTel] TEXT,
    [Direction] TEXT,
    [Missed] INTEGER,
    [Recorded] INTEGER
);
CREATE INDEX [CallsStart] ON [Calls] ([Start]);
