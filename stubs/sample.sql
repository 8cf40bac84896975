-- Sample rows for src/Schema.sql: one user whose pattern matches whoever runs the host.
INSERT INTO ixUser (ID, [User], Name, PNR, Organisation, RZ, ixfms, Tip, [Group])
  VALUES (1, '%', 'Beispielnutzer', '0012345', 'Planung', 0, 1, 0, 1);
INSERT INTO ixGroup VALUES (1, 'SG Planer', 'Planung'), (2, 'SG Leser', 'Nur lesen');
INSERT INTO ixUserGroup VALUES (1, 1), (1, 2);
INSERT INTO ixGroupProject VALUES ('12-345', 1), ('12-345', 2), ('67-890', 2);
INSERT INTO ixSecPolicy (Id, GID, ProvidedName, AllowRead, AllowWrite, GroupLevel, Description) VALUES
  (1, 1, 'Zeichnen', 1, 1, 1, 'Planer zeichnen'),
  (2, 2, 'Zeichnen', 1, 0, 2, 'Leser sehen Zeichnungen'),
  (3, 2, 'Drucken', 1, 0, 2, 'Leser drucken');
