-- Sample settings: the plant misc rate for other costs (Type 1 = kept).
INSERT INTO Setting VALUES (1,'PlantZappiKenchikuOther','',2.5);
