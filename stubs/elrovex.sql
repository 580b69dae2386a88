-- Stand-in for the database of the program this patch is for: only the code table the patch
-- writes to, with the years that group '37' holds before the patch.
create table mst_b_cd (
    mst_grp_cd varchar(10),
    mst_b_cd varchar(10),
    mst_b_nm varchar(100),
    sort_no integer,
    cre_tm timestamp,
    upd_tm timestamp
);

insert into mst_b_cd values
    ('37', '1', '2011', 10, now(), now()),
    ('37', '2', '2012', 20, now(), now()),
    ('37', '3', '2013', 30, now(), now());
