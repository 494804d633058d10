-- Two herbs with stock at location 1, for the example.
REPLACE INTO herb (herb_id, herb_name_tc, herb_name_en_py, herb_brand_tc, herb_brand_en, herb_weight) VALUES
  ('H001', '當歸', 'Dang Gui', '農本方', 'Nong''s', 500), ('H002', '黃芪', 'Huang Qi', '農本方', 'Nong''s', 100);
REPLACE INTO current_stock (location_id, herb_id, currentStk_herb_stk) VALUES (1, 'H001', 2500), (1, 'H002', 800), (2, 'H001', 40);
