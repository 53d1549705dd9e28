-- The PostgreSQL tables that the CSSD home page reads. Times of day are kept as time; the
-- queries hand them on as timestamps on the asked date. Loaded by start.sh; safe to run again.

-- Machines and other equipment; eq_type C is a CSSD machine.
CREATE TABLE IF NOT EXISTS equipment (
    eq_code varchar(20) PRIMARY KEY,
    eq_name varchar(100) NOT NULL,
    eq_type char(1) NOT NULL
);

-- A machine's working day at a hospital from valid_from to valid_to, cut into slots.
CREATE TABLE IF NOT EXISTS machine_schedule (
    sch_no serial PRIMARY KEY,
    eq_code varchar(20) NOT NULL REFERENCES equipment,
    ho_code varchar(20) NOT NULL,
    valid_from date NOT NULL,
    valid_to date NOT NULL,
    from_time time NOT NULL,
    to_time time NOT NULL,
    slot_duration integer NOT NULL,      -- minutes
    break_start time,
    break_end time
);

-- Bookings of a machine; csc_itemadded: N not started, Y items added, C completed.
CREATE TABLE IF NOT EXISTS cssd_booking (
    csn_slno serial PRIMARY KEY,
    eq_code varchar(20) NOT NULL REFERENCES equipment,
    csd_date date NOT NULL,
    csd_starttime time NOT NULL,
    csd_endtime time NOT NULL,
    csc_bookedby varchar(100) NOT NULL,
    csc_itemadded char(1) NOT NULL DEFAULT 'N',
    csc_cancelled char(1) NOT NULL DEFAULT 'N'
);

-- Times that a machine cannot be booked.
CREATE TABLE IF NOT EXISTS machine_block (
    eq_block_no serial PRIMARY KEY,
    eq_code varchar(20) NOT NULL REFERENCES equipment,
    block_date date NOT NULL,
    from_time time NOT NULL,
    to_time time NOT NULL,
    remarks varchar(200) NOT NULL DEFAULT '',
    block_cancel char(1) NOT NULL DEFAULT 'N'
);

-- Settings; HFH_CHANGE = 'A' closes a booking once its slot has ended.
CREATE TABLE IF NOT EXISTS cssd_parameter (
    param_code varchar(30) PRIMARY KEY,
    param_value varchar(100) NOT NULL
);

-- Doctors, their appointments and blocked slots.
CREATE TABLE IF NOT EXISTS doctor (
    docode varchar(20) PRIMARY KEY,
    docname varchar(100) NOT NULL,
    speciality varchar(100) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS appointment (
    app_no serial PRIMARY KEY,
    docode varchar(20) NOT NULL REFERENCES doctor,
    ho_code varchar(20) NOT NULL,
    app_date date NOT NULL,
    app_from time NOT NULL,
    app_to time NOT NULL,
    cancelled char(1) NOT NULL DEFAULT 'N'
);

CREATE TABLE IF NOT EXISTS appointment_block (
    apblk_no serial PRIMARY KEY,
    docode varchar(20) NOT NULL REFERENCES doctor,
    ho_code varchar(20) NOT NULL,
    block_date date NOT NULL,
    from_time time NOT NULL,
    to_time time NOT NULL,
    remarks varchar(200) NOT NULL DEFAULT ''
);
