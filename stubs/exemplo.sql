-- Rows of a try (README): the company, the GT document type and document 5 with three lines.
INSERT INTO Config VALUES (2, 'Transportes Exemplo Lda', 'Rua do Ouro 10', '1100-060 Lisboa');
INSERT INTO TipoDocumento VALUES (1, 13);
INSERT INTO Documento VALUES (5, 1, 'GT A/5', 'ABCD1234-5', 'Silva & Filhos', 'Rua Nova 5', '4000-001 Porto', '500 000 000',
  'Lisboa', 'Porto', '2026-12-16', '09:30', '2026-12-16', '18:00', '2026-12-16', '00-AA-00', 1, 0, 1);
INSERT INTO LinhaDocumento VALUES (51, 5, 1, 7, 'Parafusos', 4, 'UN', 10, 0);
INSERT INTO LinhaDocumento VALUES (52, 5, 2, 0, 'em caixas de 100', 0, '', 0, 0);
INSERT INTO LinhaDocumento VALUES (53, 5, 3, 8, 'Porcas', 2, 'UN', 3, 0);
