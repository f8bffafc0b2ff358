DELETE FROM tpsms.sms;
DELETE FROM tpsms.cmzcountrycode;
INSERT INTO tpsms.cmzcountrycode (code, country) VALUES ('60', 'Malaysia'), ('65', 'SINGAPORE');
INSERT INTO tpsms.sms (Recipient, Pdate, IsSend) VALUES
  ('60123456789', '2026-03-01 08:00:00', 1),
  ('60123000000', '2026-03-10 09:00:00', 1),
  ('60198765432', '2026-03-31 23:59:59', 1),
  ('6591234567', '2026-03-15 10:00:00', 1),
  ('99912345678', '2026-03-20 11:00:00', 1),
  ('60171111111', '2026-03-05 12:00:00', 0),
  ('60181111111', '2026-04-01 00:00:00', 1);
