-- The few rows a try of the middleware needs: where reader 127.0.0.1 stands, two items on tags
-- the try feeds (one expired, one deactivated), and a host that receives alerts.
INSERT INTO KaLocMst VALUES (1, 'Dock door 1');
INSERT INTO KaDevMst VALUES ('127.0.0.1', '0,1,2,3', 1);
INSERT INTO kaipaddr (IpAddr) VALUES ('alerthost');
INSERT INTO KaItmMst VALUES (1, 'Pallet of widgets'), (2, 'Box of bolts');
INSERT INTO KaItmMap VALUES ('E2000001', 1, now() - interval '1 day', 1), ('E2000002', 2, now() + interval '1 year', 0);
