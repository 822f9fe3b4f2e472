-- Tables of the lab results in database tcma, with a few lab tests for reference
CREATE TABLE labResult (
    labResult_id serial PRIMARY KEY,
    labResult_type_tc varchar(50), labResult_type_sc varchar(50), labResult_type_en varchar(50),
    labResult_name_tc varchar(100), labResult_name_sc varchar(100), labResult_name_en varchar(100),
    labResult_index_tc varchar(50), labResult_index_sc varchar(50), labResult_index_en varchar(50),
    labResult_adult_m_low_val numeric, labResult_adult_m_high_val numeric,
    labResult_adult_f_low_val numeric, labResult_adult_f_high_val numeric,
    labResult_child_low_val numeric, labResult_child_high_val numeric,
    labResult_neonate_low_val numeric, labResult_neonate_high_val numeric,
    labResult_other_low_val numeric, labResult_other_high_val numeric,
    labResult_TF boolean
);

CREATE TABLE patLabResult (
    patLabResult_id serial PRIMARY KEY,
    reg_id varchar(20) NOT NULL,
    consult_id varchar(20) NOT NULL,
    consult_dt date NOT NULL DEFAULT CURRENT_DATE,
    labResult_id integer NOT NULL REFERENCES labResult,
    patLabResult_val varchar(50),
    pat_grp varchar(20),
    staff varchar(20)
);

INSERT INTO labResult (labResult_type_tc, labResult_type_sc, labResult_type_en, labResult_name_tc, labResult_name_sc, labResult_name_en,
    labResult_index_tc, labResult_index_sc, labResult_index_en, labResult_adult_m_low_val, labResult_adult_m_high_val,
    labResult_adult_f_low_val, labResult_adult_f_high_val, labResult_neonate_low_val, labResult_neonate_high_val,
    labResult_other_low_val, labResult_other_high_val, labResult_TF) VALUES
('血液', '血液', 'Blood', '血紅蛋白', '血红蛋白', 'Haemoglobin', 'HGB', 'HGB', 'HGB', 13, 17, 12, 15, 14, 22, 11, 16, NULL),
('血液', '血液', 'Blood', '鉀', '钾', 'Potassium', 'K', 'K', 'K', NULL, NULL, NULL, NULL, NULL, NULL, 3.5, 5.0, NULL),
('血液', '血液', 'Blood', '白蛋白', '白蛋白', 'Albumin', 'ALB', 'ALB', 'ALB', NULL, NULL, NULL, NULL, NULL, NULL, 3.5, NULL, NULL),
('血液', '血液', 'Blood', '血糖', '血糖', 'Glucose', 'GLU', 'GLU', 'GLU', NULL, NULL, NULL, NULL, NULL, NULL, NULL, 7.8, NULL),
('血液', '血液', 'Blood', '乙肝表面抗體', '乙肝表面抗体', 'HBsAb', 'HBsAb', 'HBsAb', 'HBsAb', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, TRUE),
('尿液', '尿液', 'Urine', '尿蛋白', '尿蛋白', 'Protein', 'PRO', 'PRO', 'PRO', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, FALSE),
('尿液', '尿液', 'Urine', '備註', '备注', 'Remarks', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL);
