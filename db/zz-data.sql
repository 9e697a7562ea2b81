-- The small data set of the README example: the herd FR 67000001 of the GDS du Bas-Rhin, with a
-- complement, its bovines and their movements, an extraction mode with two categories, a herd-book
-- levy type of campaign 2025, and N98 tags in stock.
INSERT IGNORE INTO dbo.ORGANISME VALUES ('GDS67', 'GDS du Bas-Rhin', 1), ('CRAEL', 'Chambre d''agriculture', 0);

INSERT INTO ede.CHEPTEL (CpCheptel, NumCheptel, Denomination, DenominationCourte, Destinataire1, AdresseVoie, CodePostal, Commune, CategorieCheptelBovin, NbBovinsPresents)
VALUES ('FR', '67000001', 'EARL DU MOULIN', 'MOULIN', 'EARL DU MOULIN', '1 rue du Moulin', '67000', 'STRASBOURG', 'CPL', 3);
INSERT INTO ede.CHEPTEL_PERIODE_PRODUCTION VALUES ('FR', '67000001', 'B', '2000-01-01', NULL);
INSERT INTO ede.CHEPTEL_INFO VALUES ('FR', '67000001', '10', 0);

INSERT IGNORE INTO ref.CHEP_TYPE_COMPLEMENT VALUES ('GDS67', 'BIO', 'Agriculture biologique'), ('CRAEL', 'FAIP_VXBOU', 'Notif. élec. actif non actualisé');
INSERT INTO ede.CHEP_COMPLEMENTS (Cheptel, CdOrganisme, CdTypeComplement, DtDebutValidite, DtFinValidite, Observations)
VALUES ('67000001', 'GDS67', 'BIO', '2020-01-01', NULL, 'Certifié');

-- Bovines at 30/06/2025: two dairy cows and a heifer; a cow left in March.
INSERT INTO ede.BOVIN (CpBovin, NumBovin, Sexe, DtNaissance) VALUES
  ('FR', '6700000101', '2', '2019-03-01'), ('FR', '6700000102', '2', '2020-04-01'),
  ('FR', '6700000103', '2', '2024-02-01'), ('FR', '6700000104', '2', '2018-01-01');
INSERT INTO ede.MVT_BOVIN VALUES
  ('FR', '67000001', 'FR', '6700000101', '2019-03-01', 'N', NULL, 1, 1, '2025-07-01'),
  ('FR', '67000001', 'FR', '6700000102', '2020-04-01', 'N', NULL, 1, 1, '2025-07-01'),
  ('FR', '67000001', 'FR', '6700000103', '2024-02-01', 'N', NULL, 1, 0, '2025-07-01'),
  ('FR', '67000001', 'FR', '6700000104', '2018-01-01', 'N', '2025-03-01', 1, 1, '2025-07-01');
INSERT INTO ref.EFF_MODE_EXTRACTION VALUES ('EXEMPLE', 'Vaches et génisses laitières');
INSERT INTO ref.EFF_CATEGORIE (NomCourt, NomLong, LimiteAgeDebut, LimiteAgeFin, Sexe, Race, EstVache, CdModeExtraction) VALUES
  ('VL', 'Vaches laitières', 0, 999, '2', 1, 1, 'EXEMPLE'), ('GEN', 'Génisses laitières', 0, 999, '2', 1, 0, 'EXEMPLE');

-- Cattle levy of campaign 2025 from the APCA follow-up of December 2024: 2 € a bovine, 15 € of fixed costs.
INSERT INTO ede.COT_PRESTATION VALUES (1, 'Cotisation GDS', 0);
INSERT INTO ede.COT_TYPE_COTISATION (IdTypeCotisation, CdAnnee, CdEspece, CdModeSelection, CdOrganisme, CdDepartement, CdTypeCotisation, LibTypeCotisation, IdPrestation)
VALUES (1, 2025, 'BO', 'SQ', 'GDS67', 67, 'COTBO', 'Cotisation bovine', 1);
INSERT INTO ede.COT_TYPE_COTISATION_ARTICLE (IdTypeCotisation, NumOrdre, CdModeDecompte, LibArticle, QuantiteFixe, PrixUnitaireHT) VALUES
  (1, 0, 'SQ', 'Bovins suivis', 0, 2), (1, 1, 'FIEL', 'Frais fixes', 1, 15);
INSERT INTO ede.SUIVI_APCA VALUES ('FR', '67000001', '202412', 'TBE003', 3);

-- N98 tags in stock.
INSERT INTO ede.BOUC_BOVIN (CpCheptel, NumCheptel, CpBovin, NumBovin, TypeBoucle, DtAttribution, Disponible) VALUES
  ('FR', '67000001', 'FR', '6700000190', '4', '2025-01-15', 1), ('FR', '67000001', 'FR', '6700000191', '4', '2025-01-15', 1);
