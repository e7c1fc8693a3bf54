-- Sample rows for the example: store 1 (type CC) with a closed till on 2026-03-14, its accounts
-- and sales stats, two articles in stock at store 119, and delivery note 1.
INSERT INTO dbo.FournMag (id, type, raison_sociale) VALUES (1, 1, 'Boutique Lyon'), (7, 0, 'Fournisseur SA');
INSERT INTO dbo.Caisse (id, idMag, date, closed, remiseEspecesBanque) VALUES (10, 1, '2026-03-14', true, 40);
INSERT INTO dbo.Ticket (id, idCaisse, montant) VALUES (100, 10, 120);
INSERT INTO dbo.TicketLigne (idTicket, pVente, quantite, TVA) VALUES (100, 60, 2, 20);
INSERT INTO dbo.Paiement (idCaisse, mode, typeCB, ref, montant) VALUES
    (10, 'esp', NULL, NULL, 40), (10, 'cb', 'cb', NULL, 50), (10, 'chq', NULL, NULL, 30),
    (10, 'emis', NULL, 'AV1', -30), (10, 'util', NULL, 'AC1', 25);
INSERT INTO dbo.OptCompta (idMag, nomCompte, numCompte) VALUES
    (1, 'jnl', 'VT'), (1, 'anl', 'LYON'), (1, 'ca', '706000'), (1, 'esp', '530000'),
    (1, 'cb', '511CB'), (1, 'ch', '511CH'), (1, 'av', '419AV'), (1, 'ac', '419AC'),
    (1, 'bq', '512000');
INSERT INTO dbo.StatMag (idmag, date, totAchat) VALUES (1, '2026-03-14', 48.2);
INSERT INTO dbo.StockMag (idArt, idMag, prixAchatMoy) VALUES (1, 119, 12.3), (2, 119, 7.25);
INSERT INTO dbo.Categorie (id, nom) VALUES (1, 'Pulls');
INSERT INTO dbo.SousCategorie (id, idCategorie) VALUES (1, 1);
INSERT INTO dbo.Model (id, idSousCategorie) VALUES (1, 1);
INSERT INTO dbo.Article (id, idMod) VALUES (1, 1), (2, 1);
INSERT INTO dbo.LivraisonRetour (id, numero, dateLivr, idFourn) VALUES (1, 'BL26-001', '2026-03-10', 7);
INSERT INTO dbo.LigneLivr (idLivr, idArt, quantite, prixAchat) VALUES (1, 1, 2, 10.5), (1, 2, 1, 7.25);
