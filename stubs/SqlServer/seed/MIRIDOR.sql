-- Stand-in for a Miridor database: the rows that Miridor Check reads.
create table avoregistry (reg_version_avo text, reg_version_avo_min text, reg_version_db text, reg_client text);
insert into avoregistry values ('2.1.61', '2.1.55', '2.01.5500', 'CO-4711  ');
create table Cabinet (cab_Name text, cab_eVatPeriodicity integer);
insert into Cabinet values ('Cabinet Dupont  ', 3);
create table ClientLog (host text, login text, program text, last_seen text);
insert into ClientLog values
  ('PC-ACCOUNTING', 'miridor', 'Miridor', '2026-12-01 08:15:00'),
  ('PC-RECEPTION', 'miridor', 'Miridor Check', '2026-12-02 09:30:00');
-- The schema function TopSystem.SqlClientLog(): the client log as one XML text.
create view "TopSystem.SqlClientLog" as
  select '<SqlClientLog>' || group_concat('<Client Host="' || host || '" Login="' || login || '" Program="' || program || '" LastSeen="' || last_seen || '" />', '') || '</SqlClientLog>'
  from ClientLog;
