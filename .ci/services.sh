#!/usr/bin/env bash
# Installs and starts, on loopback, what the library's tests and example need:
# PostgreSQL and MariaDB (reached through unixODBC), with the account sync/sync.
set -eu
export DEBIAN_FRONTEND=noninteractive
need=""
for p in mono-complete unixodbc odbc-postgresql odbc-mariadb postgresql mariadb-server slapd ldap-utils; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  # slapd asks no questions when its configuration is left to us
  echo "slapd slapd/no_configuration boolean true" | debconf-set-selections
  apt-get update -q
  apt-get install -y -q $need
fi

# PostgreSQL
ver=$(ls /usr/lib/postgresql | sort -n | tail -1)
if ! pg_lsclusters -h | grep -q online; then
  pg_ctlcluster "$ver" main start
fi
for i in $(seq 1 30); do su postgres -c "psql -qAtc 'select 1'" >/dev/null 2>&1 && break; sleep 1; done
su postgres -c "psql -qAtc \"select 1 from pg_roles where rolname='sync'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"CREATE ROLE sync LOGIN SUPERUSER PASSWORD 'sync'\""
su postgres -c "psql -qAtc \"select 1 from pg_database where datname='repository'\"" | grep -q 1 ||
  su postgres -c "psql -qc 'CREATE DATABASE repository OWNER sync'"
# the code escapes text as MySQL does (\' and \\), which PostgreSQL reads so with standard_conforming_strings off
su postgres -c "psql -qc 'ALTER SYSTEM SET standard_conforming_strings = off' -c 'SELECT pg_reload_conf()'" >/dev/null
# the schema's LO type: in the repository database, and in template1 for the databases the library creates
su postgres -c "psql -q -d repository -c 'SET client_min_messages=warning; CREATE EXTENSION IF NOT EXISTS lo'"
su postgres -c "psql -q -d template1 -c 'SET client_min_messages=warning; CREATE EXTENSION IF NOT EXISTS lo'"

# MariaDB
if ! mysqladmin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mysqld_safe --bind-address=127.0.0.1 --character-set-server=latin1 --collation-server=latin1_swedish_ci --sql-mode= >/dev/null 2>&1 &)
  for i in $(seq 1 30); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
# the schema was written for latin1 servers: its key prefixes fit MyISAM's 1000 bytes only in latin1;
# the code was written for the non-strict SQL mode (it sends '' for a NULL number and passes "adjusted" warnings)
mysql -e "SET GLOBAL character_set_server='latin1'; SET GLOBAL collation_server='latin1_swedish_ci'; SET GLOBAL sql_mode='';"
mysql -e "CREATE DATABASE IF NOT EXISTS repository; CREATE USER IF NOT EXISTS 'sync'@'localhost' IDENTIFIED BY 'sync'; CREATE USER IF NOT EXISTS 'sync'@'127.0.0.1' IDENTIFIED BY 'sync'; GRANT ALL ON *.* TO 'sync'@'localhost'; GRANT ALL ON *.* TO 'sync'@'127.0.0.1'; FLUSH PRIVILEGES;"
# slapd: the directory stand-in (stubs/slapd) on 127.0.0.1:389, reached as localhost; its own config
# and data under $REPO_LDAP_RUN; administrator CN=Administrator,CN=Users,DC=ad,DC=local (name Administrator)
if ! ldapsearch -x -H ldap://localhost -s base -b "" >/dev/null 2>&1; then
  ldaprun=${REPO_LDAP_RUN:-/tmp/reposync-slapd}; stubs=$(cd "$(dirname "$0")/../stubs/slapd" && pwd)
  rm -rf "$ldaprun" && mkdir -p "$ldaprun/data"
  sed -e "s|@STUBS@|$stubs|; s|@RUN@|$ldaprun|; s|@ROOTPW@|$(slappasswd -s "${REPO_LDAP_PASSWORD:-sync}")|" \
    "$stubs/slapd.conf" >"$ldaprun/slapd.conf"
  slapadd -f "$ldaprun/slapd.conf" -l "$stubs/base.ldif"
  slapd -h "ldap://127.0.0.1:389/" -f "$ldaprun/slapd.conf"
  for i in $(seq 1 30); do ldapsearch -x -H ldap://localhost -s base -b "" >/dev/null 2>&1 && break; sleep 1; done
fi
# SQL Server stand-in (stubs/TdsServer, see its first lines) on 127.0.0.1:1433, over PostgreSQL
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  dotnet build -c Release -v q "$(dirname "$0")/../stubs/TdsServer/TdsServer.vbproj" >/dev/null
  (nohup mono "$(dirname "$0")/../stubs/TdsServer/bin/Release/net48/TdsServer.exe" >/tmp/tdsserver.log 2>&1 &)
  for i in $(seq 1 30); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 1; done
fi
echo "services: PostgreSQL, MariaDB, slapd and the SQL Server stand-in ready"
