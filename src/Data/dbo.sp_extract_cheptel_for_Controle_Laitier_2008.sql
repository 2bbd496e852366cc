-- The herds to bill in milk recording for a year, a service and a month: @CdAnnee, @CdPrestation,
-- @MoisCl (year and month), @DtFinMois; the herd numbers LIKE @Departement; at most @MaxElev of them.
SELECT Cheptel, NatureControle, ResponsableMesure, NbTraiteObserve, FrequencePassage, SecteurCl,
       PresenceRobot, DatCtle, TroupNbVP, MoisCl, DtFinMois
FROM controle_laitier
WHERE CdAnnee = @CdAnnee
  AND CdPrestation = @CdPrestation
  AND Cheptel LIKE @Departement
  AND MoisCl = @MoisCl
  AND DtFinMois = date(@DtFinMois)
ORDER BY Cheptel
LIMIT @MaxElev;
