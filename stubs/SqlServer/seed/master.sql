-- Stand-in for SQL Server's own properties, read for @@version and SERVERPROPERTY(...).
create table ServerProperty (name text primary key collate nocase, value text);
insert into ServerProperty values
  ('@@version', 'Microsoft SQL Server 2014 - 12.0.2000.8 (X64) Express Edition (64-bit) on Windows NT 6.3 <X64>'),
  ('ProductVersion', '12.0.2000.8'),
  ('ProductLevel', 'RTM'),
  ('Edition', 'Express Edition (64-bit)'),
  ('EngineEdition', '4');
