-- Sample data for the start command: one pending patch-log posting (meta data and an empty zip).
INSERT INTO post_to_crm (ptc_purpose, ptc_meta_data, ptc_attachment, ptc_status)
VALUES (NULL, '{"patch":"6.0.1","log":"applied"}', 0x504B0506000000000000000000000000000000000000, 'P')
GO
