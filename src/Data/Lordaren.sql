-- The tables of Lordaren's DalteRio part, in SQLite: sqlite3 base.db < src/Data/Lordaren.sql
-- Dates are ISO texts (yyyy-MM-dd, with the time for the sendings); flags are 0 or 1.

CREATE TABLE tiers (
    id_tiers INTEGER PRIMARY KEY,
    numero TEXT NOT NULL,
    destinataire TEXT NOT NULL,
    adresse1 TEXT,
    adresse2 TEXT,
    code_postal TEXT NOT NULL,
    commune TEXT NOT NULL
);

-- A third party with a row here gets its mail there.
CREATE TABLE adresse_courrier (
    id_tiers INTEGER PRIMARY KEY REFERENCES tiers,
    destinataire TEXT NOT NULL,
    adresse1 TEXT,
    adresse2 TEXT,
    code_postal TEXT NOT NULL,
    commune TEXT NOT NULL
);

-- A herd as it stood from date_debut to date_fin (still so when date_fin is null).
CREATE TABLE cheptel (
    id_cheptel INTEGER PRIMARY KEY,
    id_tiers INTEGER NOT NULL REFERENCES tiers,
    pays TEXT NOT NULL DEFAULT 'FR',
    numero TEXT NOT NULL,
    denomination TEXT NOT NULL,
    date_debut TEXT NOT NULL,
    date_fin TEXT
);

-- The N98 tags a herd still has for its births.
CREATE TABLE stock_n98 (
    pays TEXT NOT NULL DEFAULT 'FR',
    numero_cheptel TEXT NOT NULL,
    numero_boucle TEXT NOT NULL
);

CREATE TABLE organisme (
    code TEXT PRIMARY KEY,
    libelle TEXT
);

CREATE TABLE categorie_prestation (
    code_organisme TEXT NOT NULL REFERENCES organisme,
    code TEXT NOT NULL,
    libelle TEXT,
    PRIMARY KEY (code_organisme, code)
);

CREATE TABLE prestation (
    id_prestation INTEGER PRIMARY KEY,
    code_categorie TEXT NOT NULL,
    libelle TEXT
);

CREATE TABLE commande (
    id_commande INTEGER PRIMARY KEY,
    numero TEXT NOT NULL,
    code_fabricant TEXT
);

-- net_ttc is the total as stored; the articles give it again when it is recalculated.
-- An invoice has a titre once numero_titre is set; est_facture is 0 for a quote or a credit note.
CREATE TABLE facture (
    id_facture INTEGER PRIMARY KEY,
    id_tiers INTEGER NOT NULL REFERENCES tiers,
    id_prestation INTEGER REFERENCES prestation,
    id_commande INTEGER REFERENCES commande,
    numero_ordre INTEGER NOT NULL,
    annee INTEGER NOT NULL,
    secteur_cl TEXT,
    net_ttc REAL NOT NULL DEFAULT 0,
    date_creation TEXT NOT NULL,
    date_limite TEXT NOT NULL,
    est_facture INTEGER NOT NULL DEFAULT 1,
    numero_titre TEXT
);

CREATE TABLE article (
    id_article INTEGER PRIMARY KEY,
    id_facture INTEGER NOT NULL REFERENCES facture,
    code_reference TEXT NOT NULL,
    montant_ttc REAL NOT NULL,
    facultatif INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE paiement (
    id_paiement INTEGER PRIMARY KEY,
    id_facture INTEGER NOT NULL REFERENCES facture,
    montant REAL NOT NULL
);

-- One cotisation per invoice.
CREATE TABLE cotisation (
    id_facture INTEGER PRIMARY KEY REFERENCES facture,
    categorie TEXT NOT NULL,
    nombre_bovins INTEGER NOT NULL DEFAULT 0,
    nombre_pages_livre INTEGER NOT NULL DEFAULT 0,
    part_fdsea INTEGER NOT NULL DEFAULT 0,
    part_caisse_solidarite INTEGER NOT NULL DEFAULT 0,
    notification_electronique INTEGER NOT NULL DEFAULT 0,
    date_edition_livre TEXT,
    mouvements_papier INTEGER NOT NULL DEFAULT 0,
    mouvements_electronique INTEGER NOT NULL DEFAULT 0,
    mouvements_ignores INTEGER NOT NULL DEFAULT 0
);

-- The days to pay a reminder of each rank; a rank with no row keeps 21 days.
CREATE TABLE delai_paiement_rappel (
    rang INTEGER PRIMARY KEY,
    nombre_jours INTEGER NOT NULL
);

CREATE TABLE adhesion_prel_auto (
    id_adhesion INTEGER PRIMARY KEY,
    pays TEXT NOT NULL DEFAULT 'FR',
    numero_cheptel TEXT NOT NULL,
    code_organisme TEXT NOT NULL,
    code_categorie TEXT NOT NULL,
    date_debut TEXT NOT NULL,
    date_fin TEXT
);

CREATE TABLE type_complement_cheptel (
    code TEXT NOT NULL,
    code_organisme TEXT NOT NULL,
    libelle TEXT,
    PRIMARY KEY (code, code_organisme)
);

CREATE TABLE complement_cheptel (
    id_complement INTEGER PRIMARY KEY,
    code_type TEXT NOT NULL,
    code_organisme TEXT NOT NULL,
    pays TEXT NOT NULL DEFAULT 'FR',
    numero_cheptel TEXT NOT NULL,
    date_debut TEXT NOT NULL,
    date_fin TEXT
);

-- The milk-recording protocol (TypageProtocolePeseeCL) of each way of weighing.
CREATE TABLE protocole_pesee_cl (
    responsable_mesure TEXT,
    nb_traite_observe TEXT,
    frequence_passage TEXT,
    type_contrat INTEGER NOT NULL
);

-- The milk-recording rows of each month, as dbo.sp_extract_cheptel_for_Controle_Laitier_2008 selects them.
CREATE TABLE controle_laitier (
    CdAnnee TEXT NOT NULL,
    CdPrestation INTEGER NOT NULL,
    Cheptel TEXT NOT NULL,
    NatureControle TEXT,
    ResponsableMesure TEXT,
    NbTraiteObserve TEXT,
    FrequencePassage TEXT,
    SecteurCl TEXT,
    PresenceRobot INTEGER,
    DatCtle TEXT,
    TroupNbVP INTEGER,
    MoisCl TEXT NOT NULL,
    DtFinMois TEXT NOT NULL
);

-- An entry per mailing type (the group's name, or AppelCotisation) and invoice or order.
CREATE TABLE edit_histo (
    id_edition INTEGER PRIMARY KEY,
    type_edition TEXT NOT NULL,
    id_facture INTEGER REFERENCES facture,
    id_commande INTEGER REFERENCES commande,
    code_reponse TEXT
);

-- The sendings of an entry: rank 0 is the first, then 1, 2... for the reminders.
CREATE TABLE edit_histo_suivi (
    id_edition INTEGER NOT NULL REFERENCES edit_histo,
    rang INTEGER NOT NULL,
    date_edition TEXT NOT NULL,
    PRIMARY KEY (id_edition, rang)
);

-- The archive of the letters sent to herds.
CREATE TABLE edit_histo_elevage (
    id_edition INTEGER PRIMARY KEY,
    code_modele INTEGER NOT NULL,
    code_organisme TEXT NOT NULL,
    type_document INTEGER NOT NULL,
    annee INTEGER NOT NULL,
    pays TEXT NOT NULL DEFAULT 'FR',
    numero_cheptel TEXT NOT NULL,
    date_edition TEXT NOT NULL
);
