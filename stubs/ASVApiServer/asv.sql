-- Stands in for the database of an ASV school administration host (schema asv, svp_* tables as
-- read by the ASV entity classes in EFEntities/src/ASVenthities.cs), with a little invented data.
-- Run: psql -h 127.0.0.1 -U inventory -d <database> -f asv.sql   (drops and re-creates schema asv)
-- The start's connection check reads public.schueler (SVPSchueler in EFEntities) from this database too.
SET client_min_messages = warning;
DROP SCHEMA IF EXISTS asv CASCADE;
CREATE SCHEMA asv;
CREATE TABLE asv.svp_wl_schuljahr (id text PRIMARY KEY, sortierung_asd integer NOT NULL DEFAULT 0, schluessel text, kurzform text);
CREATE TABLE asv.svp_schule_stamm (id text PRIMARY KEY, schulart_kurzform text, dienststellenname text, schullogo bytea, wl_schulart_asv_id text);
CREATE TABLE asv.svp_schule_schuljahr (id text PRIMARY KEY, schule_stamm_id text, schuljahr_id text);
CREATE TABLE asv.svp_klasse (id text PRIMARY KEY, klassenname_lang text, klassenname text, schule_schuljahr_id text, wl_klassenart_id text, wl_schuelersortierung_id text, sortierung integer NOT NULL DEFAULT 0, client_key text, aktiv_von timestamp, aktiv_bis timestamp, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_klassengruppe (id text PRIMARY KEY, klasse_id text, bildungsgang_id text, kennung text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0, sortierung integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_anschrift (id text PRIMARY KEY, strasse text, nummer text, postleitzahl text, ortsbezeichnung text, ortsteil text, wl_staat_id text, wl_anschriftstyp_id text, gemeinde_id text, schule_stamm_id text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_schueler_anschrift (id text PRIMARY KEY, person_id text, schueler_stamm_id text, wl_anschriftstyp_id text, anschrift_id text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer, auskunftsberechtigt integer, hauptansprechpartner integer, im_verteiler_schriftverkehr integer, reiter_nr integer);
CREATE TABLE asv.svp_schueler_kommunikation (id text PRIMARY KEY, kommunikation_id text, schueler_stamm_id text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer);
CREATE TABLE asv.svp_lehrer_stamm_kommunikation (id text PRIMARY KEY, kommunikation_id text, lehrer_stamm_id text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_kommunikation (id text PRIMARY KEY, anschrift_id text, wl_kommunikationstyp_id text, kommunikationsadresse text, sortierung integer NOT NULL DEFAULT 0, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_person_kommunikation (id text PRIMARY KEY, person_id text, kommunikation_id text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_schueler_stamm (id text PRIMARY KEY, schuelernummer text, schule_stamm_id text, familienname text, rufname text, vornamen text, bild text, wl_geschlecht_id text, wl_anrede_id text, wl_staatsangehoerigkeit_id text, wl_geburtsdatum_art_id text, wl_religionszugehoerigkeit_id text, fremdsprache_id text, geburtsdatum timestamp NOT NULL DEFAULT now(), geburtsort text, geburtsname text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, sortierung integer NOT NULL DEFAULT 0, version integer NOT NULL DEFAULT 0, wl_geburtsland_id text, eintrittsbemerkung text, austrittsbemerkung text, eintrittsdatum timestamp, austrittsdatum timestamp, wl_austritt_grund_id text);
CREATE TABLE asv.svp_schueler_schuljahr (id text PRIMARY KEY, schueler_stamm_id text, schuljahr_id text, klassengruppe_id text, religion_ethik_id text, religion_ethik_2hj_id text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_schuelerfach (id text PRIMARY KEY, anzeigeform text, unterrichtsfach_id text);
CREATE TABLE asv.svp_lehrer_stamm (id text PRIMARY KEY, listenname text, geburtsdatum timestamp NOT NULL DEFAULT now(), vornamen text, familienname text, anschrift_id text, wl_geschlecht_id text, wl_konfession_id text, stammschule_id text, verwaltet_von_schule_id text, geburtsort text, ist_lbv smallint NOT NULL DEFAULT 0, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_klassenleitung (id text PRIMARY KEY, klasse_id text, lehrer_schuljahr_schule_id text);
CREATE TABLE asv.svp_lehrer_schuljahr_schule (id text PRIMARY KEY, schule_schuljahr_id text, lehrer_schuljahr_id text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_lehrer_schuljahr (id text PRIMARY KEY, lehrer_stamm_id text, schuljahr_id text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_wl_teilnahme_religion_ethik (id text PRIMARY KEY, kurzform text, langform text);
CREATE TABLE asv.svp_wl_unterrichtsfach (id text PRIMARY KEY, schluessel text, anzeigeform text, wl_lehrbereich_id text, kurzform text, langform text, ist_fremdsprache integer NOT NULL DEFAULT 0, bemerkung text);
CREATE TABLE asv.svp_wl_schulart_unterrichtsfach (id text PRIMARY KEY, unterrichtsfach_id text, wl_schulart_asv_id text);
CREATE TABLE asv.svp_wl_wert (id text PRIMARY KEY, werteliste_id text, anzeigeform text, kurzform text);
CREATE TABLE asv.svp_fremdsprache (id text PRIMARY KEY, schueler_stamm_id text, unterrichtsfach_id text, sortierung text);
CREATE TABLE asv.svp_schueler_ansprechpartner (id text PRIMARY KEY, schueler_stamm_id text, kommunikation_id text);
CREATE TABLE asv.svp_wl_schulverzeichnis_zentral (id text PRIMARY KEY, schulnummer text, dienststellenname text, anschrift_id text);
CREATE TABLE asv.svp_schueler_freitext (id text PRIMARY KEY, schueler_stamm_id text, freitext_bezeichnung_id text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_freitext_bezeichnung (id text PRIMARY KEY, schule_stamm_id text, bezeichnung text, nr integer NOT NULL DEFAULT 0, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_person (id text PRIMARY KEY, schule_stamm_id text, wl_personentyp_id text, familienname text, vornamen text, anschrift_id text, wl_anrede_id text, wl_geschlecht_id text, personal integer NOT NULL DEFAULT 0, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_betrieb (id text PRIMARY KEY, name1 text, name2 text, schule_stamm_id text, anschrift_id text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_betrieb_beruf_person (id text PRIMARY KEY, betrieb_id text, person_id text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);
CREATE TABLE asv.svp_ausbildung (id text PRIMARY KEY, schueler_schuljahr_id text, betrieb_beruf_person_id text, client_key text, create_date timestamp NOT NULL DEFAULT now(), create_user text, version integer NOT NULL DEFAULT 0);

-- value lists (gender, address and communication types as the program's mapping reads them)
INSERT INTO asv.svp_wl_wert (id, werteliste_id, anzeigeform, kurzform) VALUES
  ('G_M', 'geschlecht', 'männlich', 'm'), ('G_W', 'geschlecht', 'weiblich', 'w'),
  ('RK', 'religion', 'römisch-katholisch', 'RK'), ('EV', 'religion', 'evangelisch', 'EV');
INSERT INTO asv.svp_wl_teilnahme_religion_ethik (id, kurzform, langform) VALUES ('K', 'K', 'Katholische Religionslehre'), ('Eth', 'Eth', 'Ethik');
INSERT INTO asv.svp_wl_unterrichtsfach (id, schluessel, anzeigeform, kurzform, langform, ist_fremdsprache) VALUES
  ('F_E', 'E', 'Englisch', 'E', 'Englisch', 1), ('F_L', 'L', 'Latein', 'L', 'Latein', 1);
INSERT INTO asv.svp_wl_schuljahr (id, sortierung_asd, schluessel, kurzform) VALUES ('SJ2526', 1, '2025', '2025/26');

-- schools: the "sys" row is the host's own system row, not a school
INSERT INTO asv.svp_schule_stamm (id, schulart_kurzform, dienststellenname, wl_schulart_asv_id) VALUES
  ('sys', 'sys', 'System', NULL),
  ('S1', 'GY', 'Gymnasium Am Beispielweg', 'SA_GY'),
  ('S2', 'RS', 'Realschule Musterstadt', 'SA_RS');
INSERT INTO asv.svp_schule_schuljahr (id, schule_stamm_id, schuljahr_id) VALUES ('SSJ1', 'S1', 'SJ2526'), ('SSJ2', 'S2', 'SJ2526');

-- classes and their groups
INSERT INTO asv.svp_klasse (id, klassenname_lang, klassenname, schule_schuljahr_id, sortierung, aktiv_von, aktiv_bis) VALUES
  ('K5A', 'Klasse 5a', '5a', 'SSJ1', 1, '2025-08-01', '2026-07-31'),
  ('K5B', 'Klasse 5b', '5b', 'SSJ1', 2, '2025-08-01', '2026-07-31'),
  ('K7A', 'Klasse 7a', '7a', 'SSJ2', 1, '2025-08-01', '2026-07-31');
INSERT INTO asv.svp_klassengruppe (id, klasse_id, kennung, sortierung) VALUES
  ('KG5A', 'K5A', 'a', 1), ('KG5B', 'K5B', 'b', 1), ('KG7A', 'K7A', 'a', 1);

-- pupils
INSERT INTO asv.svp_schueler_stamm (id, schuelernummer, schule_stamm_id, familienname, rufname, vornamen, wl_geschlecht_id, wl_religionszugehoerigkeit_id, geburtsdatum, eintrittsdatum) VALUES
  ('P1', '1001', 'S1', 'Beispiel', 'Anna', 'Anna Maria', 'G_W', 'RK', '2014-03-02', '2025-09-10'),
  ('P2', '1002', 'S1', 'Muster', 'Ben', 'Ben', 'G_M', 'EV', '2014-07-19', '2025-09-10'),
  ('P3', '1003', 'S1', 'Probe', 'Clara', 'Clara', 'G_W', NULL, '2013-11-30', '2025-09-10'),
  ('P4', '2001', 'S2', 'Test', 'David', 'David Paul', 'G_M', 'RK', '2012-01-15', '2023-09-12');
INSERT INTO asv.svp_schueler_schuljahr (id, schueler_stamm_id, schuljahr_id, klassengruppe_id, religion_ethik_id, religion_ethik_2hj_id) VALUES
  ('PSJ1', 'P1', 'SJ2526', 'KG5A', 'K', 'K'), ('PSJ2', 'P2', 'SJ2526', 'KG5A', 'Eth', 'Eth'),
  ('PSJ3', 'P3', 'SJ2526', 'KG5B', 'Eth', 'Eth'), ('PSJ4', 'P4', 'SJ2526', 'KG7A', 'K', 'K');
INSERT INTO asv.svp_fremdsprache (id, schueler_stamm_id, unterrichtsfach_id, sortierung) VALUES ('FS1', 'P1', 'F_E', '1'), ('FS2', 'P1', 'F_L', '2');
INSERT INTO asv.svp_anschrift (id, strasse, nummer, postleitzahl, ortsbezeichnung, ortsteil, wl_anschriftstyp_id) VALUES
  ('A1', 'Lindenstraße', '4', '12345', 'Musterstadt', 'Nord', '1016_03'),
  ('A2', 'Ahornweg', '17b', '12345', 'Musterstadt', NULL, '1016_03'),
  ('A3', 'Birkenallee', '9', '12346', 'Beispielheim', NULL, '1016_03'),
  ('A4', 'Eichenplatz', '1', '12347', 'Probedorf', NULL, '1016_03');
INSERT INTO asv.svp_schueler_anschrift (id, person_id, schueler_stamm_id, wl_anschriftstyp_id, anschrift_id) VALUES
  ('SA1', NULL, 'P1', '1016_03', 'A1'), ('SA2', NULL, 'P2', '1016_03', 'A2'),
  ('SA3', NULL, 'P3', '1016_03', 'A3'), ('SA4', NULL, 'P4', '1016_03', 'A4');
INSERT INTO asv.svp_kommunikation (id, wl_kommunikationstyp_id, kommunikationsadresse, sortierung) VALUES
  ('KO1', '2087_7', 'anna.beispiel@mail.example', 1), ('KO2', '2087_1', '01234 56789', 2),
  ('KO3', '2087_7', 'ben.muster@mail.example', 1);
INSERT INTO asv.svp_schueler_kommunikation (id, kommunikation_id, schueler_stamm_id) VALUES
  ('SK1', 'KO1', 'P1'), ('SK2', 'KO2', 'P1'), ('SK3', 'KO3', 'P2');

-- a teacher leading class 5a
INSERT INTO asv.svp_lehrer_stamm (id, listenname, geburtsdatum, vornamen, familienname, anschrift_id, wl_geschlecht_id, stammschule_id) VALUES
  ('L1', 'Lehrmann, Lena', '1980-05-05', 'Lena', 'Lehrmann', 'A3', 'G_W', 'S1');
INSERT INTO asv.svp_lehrer_schuljahr (id, lehrer_stamm_id, schuljahr_id) VALUES ('LSJ1', 'L1', 'SJ2526');
INSERT INTO asv.svp_lehrer_schuljahr_schule (id, schule_schuljahr_id, lehrer_schuljahr_id) VALUES ('LSS1', 'SSJ1', 'LSJ1');
INSERT INTO asv.svp_klassenleitung (id, klasse_id, lehrer_schuljahr_schule_id) VALUES ('KL1', 'K5A', 'LSS1');

-- the pupils table the start's connection check reads (EFEntities SVPSchueler)
DROP TABLE IF EXISTS public.schueler;
CREATE TABLE public.schueler (id integer PRIMARY KEY, name text, vorname text, geschlecht text, geburtstag timestamp, strasse text, hausnr text, plz text, ort text, telefon1 text, email1 text, email2 text, religion_id integer);
INSERT INTO public.schueler (id, name, vorname, geschlecht, geburtstag, strasse, hausnr, plz, ort) VALUES
  (1001, 'Beispiel', 'Anna', 'w', '2014-03-02', 'Lindenstraße', '4', '12345', 'Musterstadt'),
  (1002, 'Muster', 'Ben', 'm', '2014-07-19', 'Ahornweg', '17b', '12345', 'Musterstadt');
