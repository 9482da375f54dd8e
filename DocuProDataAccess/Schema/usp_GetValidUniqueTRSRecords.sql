CREATE OR REPLACE PROCEDURE usp_GetValidUniqueTRSRecords()
BEGIN
    -- The distinct township/range/section values of the converted legals, trimmed; valid: township and
    -- range each hold a digit. A missing section is returned blank.
    SELECT DISTINCT TRIM(`LegalTownship`) AS `LegalTownship`, TRIM(`LegalRange`) AS `LegalRange`,
           TRIM(COALESCE(`LegalSection`, '')) AS `LegalSection`
    FROM `LKUPLegalsConversion`
    WHERE `LegalTownship` REGEXP '[0-9]' AND `LegalRange` REGEXP '[0-9]'
    ORDER BY 1, 2, 3;
END
