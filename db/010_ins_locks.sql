-- Record locks of DataObjectClass (001_DbUtility): BeginTransaction(Id, InitialSequenceID) calls
-- INS.PROC_CONCURRENCY_LOCK, InitiateTransaction(Id) INS.PROC_CONCURRENCY_LOCK_INITIATE, and
-- UnLockTransaction (on commit and on rollback) INS.PROC_CONCURRENCY_UNLOCK, each as
-- "select INS.PROC_...(:pLockId, <position of the first comma in Id or -1>, ...) from dual".
-- A lock is a row per lock id naming its holder by a sequence id. A lock held by another holder
-- is refused with -1 until that holder releases it or its AUTO_UNLOCK_DURATION (minutes, from
-- the caller's appSettings) has run out. The transaction-level advisory lock refuses a second
-- taker at once while the first one's transaction, which holds its lock row, is still open.
SET ROLE ins;

CREATE SEQUENCE IF NOT EXISTS ins.seq_concurrency_lock;

CREATE TABLE IF NOT EXISTS ins.cnfgtr_concurrency_lock (
    txt_lock_id         varchar(500) PRIMARY KEY,
    txt_lock_part1      varchar(500),   -- Id before its first comma (all of Id when it has none)
    txt_lock_part2      varchar(500),   -- Id after its first comma
    num_seq_id          numeric NOT NULL,
    num_unlock_duration numeric NOT NULL,
    dat_lock_time       timestamp NOT NULL,
    txt_key1            varchar(100),
    txt_key2            varchar(100)
);

-- Takes or renews the lock for p_seq_id (a new holder when 0) and returns the holder's sequence
-- id, or -1 when another holder has it.
CREATE OR REPLACE FUNCTION ins.proc_concurrency_lock(p_lock_id varchar, p_comma_pos numeric,
    p_duration numeric, p_key1 varchar, p_key2 varchar, p_seq_id numeric)
RETURNS numeric LANGUAGE plpgsql AS $$
DECLARE
    held ins.cnfgtr_concurrency_lock%ROWTYPE;
    seq  numeric := coalesce(p_seq_id, 0);
BEGIN
    IF NOT pg_try_advisory_xact_lock(hashtext('ins.concurrency_lock:' || p_lock_id)) THEN
        RETURN -1;
    END IF;
    SELECT * INTO held FROM ins.cnfgtr_concurrency_lock WHERE txt_lock_id = p_lock_id FOR UPDATE;
    IF FOUND AND held.num_seq_id <> seq
       AND held.dat_lock_time + held.num_unlock_duration * interval '1 minute' > clock_timestamp() THEN
        RETURN -1;
    END IF;
    IF seq = 0 THEN
        seq := nextval('ins.seq_concurrency_lock');
    END IF;
    DELETE FROM ins.cnfgtr_concurrency_lock WHERE txt_lock_id = p_lock_id;
    INSERT INTO ins.cnfgtr_concurrency_lock
        (txt_lock_id, txt_lock_part1, txt_lock_part2, num_seq_id, num_unlock_duration, dat_lock_time, txt_key1, txt_key2)
    VALUES (p_lock_id,
            CASE WHEN p_comma_pos >= 0 THEN substr(p_lock_id, 1, p_comma_pos::int) ELSE p_lock_id END,
            CASE WHEN p_comma_pos >= 0 THEN substr(p_lock_id, p_comma_pos::int + 2) END,
            seq, coalesce(p_duration, 0), clock_timestamp(), p_key1, p_key2);
    RETURN seq;
END $$;

-- Takes the lock for a new holder; -1 when anyone holds it.
CREATE OR REPLACE FUNCTION ins.proc_concurrency_lock_initiate(p_lock_id varchar, p_comma_pos numeric,
    p_duration numeric, p_key1 varchar, p_key2 varchar)
RETURNS numeric LANGUAGE sql AS $$
    SELECT ins.proc_concurrency_lock(p_lock_id, p_comma_pos, p_duration, p_key1, p_key2, 0);
$$;

-- Releases the holder's lock: 1 when it was released, 0 when p_seq_id held no lock on p_lock_id.
-- p_commit is 1 on the commit path and 0 on the rollback path; the release is part of the
-- caller's transaction either way.
CREATE OR REPLACE FUNCTION ins.proc_concurrency_unlock(p_lock_id varchar, p_comma_pos numeric,
    p_seq_id numeric, p_key1 varchar, p_key2 varchar, p_commit numeric)
RETURNS numeric LANGUAGE plpgsql AS $$
BEGIN
    DELETE FROM ins.cnfgtr_concurrency_lock WHERE txt_lock_id = p_lock_id AND num_seq_id = p_seq_id;
    RETURN CASE WHEN FOUND THEN 1 ELSE 0 END;
END $$;

RESET ROLE;
