-- Stand-in for the vendor's account service: the SQLite schema of data/account.db.
-- Only the tables and columns the client's statements name, plus obreren_site_user,
-- which the view v_mdp_site_user needs to give each user a permission level per site.
-- There are no licence tables: the stand-in refuses every statement that names one.

-- Accounts, users and sites (login, command-line start, licence lookup of account_id).
create table obreren_account (account_id text primary key, account_owner text);
create table obreren_user_account (user_id text primary key, password text, first_name text, last_name text);
create table obreren_site (site_id text primary key, site_name text, account_id text);
create table obreren_site_user (site_id text, user_id text, permission_level text, primary key (site_id, user_id));
create view mdp_site as select * from obreren_site;

create view v_mdp_site_user as
select s.site_id, s.site_name, s.account_id, u.user_id, u.password, u.first_name, u.last_name, su.permission_level
from obreren_site_user su
inner join obreren_site s on s.site_id = su.site_id
inner join obreren_user_account u on u.user_id = su.user_id;

-- Adding a site user is one insert into the view; the first user of a site owns its account.
create trigger v_mdp_site_user_insert instead of insert on v_mdp_site_user
begin
  insert or replace into obreren_user_account (user_id, password, first_name, last_name) values (new.user_id, new.password, new.first_name, new.last_name);
  insert or ignore into obreren_account (account_id, account_owner) values (coalesce(new.account_id, new.site_id), new.user_id);
  insert or replace into obreren_site (site_id, site_name, account_id) values (new.site_id, new.site_name, coalesce(new.account_id, new.site_id));
  insert or replace into obreren_site_user (site_id, user_id, permission_level) values (new.site_id, new.user_id, new.permission_level);
end;

-- Folders registered per site, machine and user (DOCUMENT and PROFILE).
create table mdp_client_folder (site_id text, computer_id text, security_id text, folder text, client_application text, folder_type text);
create view obreren_client_folder as select * from mdp_client_folder;

-- Service and new-version messages, product versions.
create table mdp_user_message (site_id text, user_id text, product_id text, message text, user_lockout text, repeating text, active text);
create table mdp_product (product_id text, product_name text, version_major text, version_minor text, version_revision text, release_date text, release_type text, active text);
create view obreren_product as select * from mdp_product;

-- Documents, approvals and queued e-mail.
create table mdp_document (site_id text, file_name text, display text, active text, ready_to_delete text);
create table mdp_approval (site_id text, file_name text, approved text, type text, approval_email_address text, category_name text, date_time_stamp text default current_timestamp);
create table epe_email_messages (site_id text, email_address text, format text, subject text, content text, cc text, reply_to text, edit_mode text, character_set text, send_from_user_machine text, processed text, date_created text default current_timestamp);
