-- Creates every table that the processors use. Column names are the property names of the
-- DocuProCommon types that they fill, in lower case with underscores.
CREATE TABLE departments (id serial PRIMARY KEY, name text NOT NULL UNIQUE,
    next_available_document_number integer NOT NULL DEFAULT 1, reset_incremental_annually boolean NOT NULL DEFAULT false);
CREATE TABLE instruments (id serial PRIMARY KEY, name text NOT NULL UNIQUE, is_active boolean NOT NULL DEFAULT true);
CREATE TABLE department_options (department_id integer REFERENCES departments ON DELETE CASCADE,
    instrument_id integer REFERENCES instruments, recording_fee numeric(12, 2) NOT NULL DEFAULT 0,
    additional_page_fee numeric(12, 2) NOT NULL DEFAULT 0, PRIMARY KEY (department_id, instrument_id));
CREATE TABLE documents (id serial PRIMARY KEY, department_id integer NOT NULL REFERENCES departments,
    instrument_id integer NOT NULL REFERENCES instruments, document_number text NOT NULL,
    record_date timestamp NOT NULL DEFAULT localtimestamp);
CREATE TABLE users (id serial PRIMARY KEY, user_name text NOT NULL UNIQUE, display_name text NOT NULL DEFAULT '',
    password_hash text NOT NULL DEFAULT '', is_active boolean NOT NULL DEFAULT true,
    is_public_printing_user boolean NOT NULL DEFAULT false, email_signature text NOT NULL DEFAULT '');
CREATE TABLE roles (id bigserial PRIMARY KEY, name text NOT NULL UNIQUE);
CREATE TABLE role_security_keys (role_id bigint REFERENCES roles ON DELETE CASCADE,
    security_key text, PRIMARY KEY (role_id, security_key));
CREATE TABLE user_roles (user_id integer REFERENCES users ON DELETE CASCADE,
    role_id bigint REFERENCES roles ON DELETE CASCADE, PRIMARY KEY (user_id, role_id));
CREATE TABLE user_departments (user_id integer REFERENCES users ON DELETE CASCADE,
    department_id integer REFERENCES departments ON DELETE CASCADE, PRIMARY KEY (user_id, department_id));
CREATE TABLE user_email_addresses (user_id integer REFERENCES users ON DELETE CASCADE,
    address text, PRIMARY KEY (user_id, address));
CREATE TABLE user_options (user_id integer REFERENCES users ON DELETE CASCADE,
    option_key text, option_value text NOT NULL, PRIMARY KEY (user_id, option_key));
CREATE TABLE titles (id serial PRIMARY KEY, title_number text NOT NULL, vin text NOT NULL DEFAULT '',
    year integer NOT NULL DEFAULT 0, make text NOT NULL DEFAULT '', body text NOT NULL DEFAULT '',
    title_type text NOT NULL DEFAULT '', return_code integer NOT NULL DEFAULT 0, document_id integer REFERENCES documents);
CREATE TABLE title_lookups (id serial PRIMARY KEY, lookup_type text NOT NULL, code text NOT NULL,
    description text NOT NULL DEFAULT '', is_active boolean NOT NULL DEFAULT true, UNIQUE (lookup_type, code));
CREATE TABLE title_brands (title_id integer REFERENCES titles ON DELETE CASCADE,
    brand_id integer REFERENCES title_lookups, PRIMARY KEY (title_id, brand_id));
CREATE TABLE protected_vins (id serial PRIMARY KEY, vin text NOT NULL, name text NOT NULL DEFAULT '');
CREATE TABLE title_event_log (id serial PRIMARY KEY, title_id integer NOT NULL REFERENCES titles ON DELETE CASCADE,
    user_id integer NOT NULL, message text NOT NULL, logged_at timestamp NOT NULL DEFAULT localtimestamp);
CREATE TABLE liens (id serial PRIMARY KEY, title_id integer NOT NULL REFERENCES titles ON DELETE CASCADE,
    lien_holder text NOT NULL, amount numeric(12, 2) NOT NULL DEFAULT 0, document_id integer NOT NULL REFERENCES documents,
    record_date timestamp NOT NULL DEFAULT localtimestamp, is_released boolean NOT NULL DEFAULT false,
    termination_document_id integer REFERENCES documents, termination_date timestamp);
CREATE TABLE image_types (id serial PRIMARY KEY, name text NOT NULL UNIQUE);
CREATE TABLE images (id serial PRIMARY KEY, document_id integer NOT NULL REFERENCES documents,
    page_number integer NOT NULL, image_type_id integer NOT NULL REFERENCES image_types, relative_path text NOT NULL,
    file_name text NOT NULL, last_modified_date timestamp NOT NULL DEFAULT localtimestamp);
CREATE TABLE idoc_export_history (id serial PRIMARY KEY, customer_id integer NOT NULL,
    exported_at timestamp NOT NULL DEFAULT localtimestamp, exported_count integer NOT NULL, export_file_path text NOT NULL);

