#!/usr/bin/env bash
# Sets up MariaDB with the settings the program's SQL needs, loads sql/lorbefen.sql into it
# (dropping any earlier lorbefen database), and checks the first log-in and the logIt account.
# Run from anywhere: bash .ci/db.sh   (as root, or with sudo available). Exits non-zero on failure.
set -euo pipefail

ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
SCHEMA="$ROOT/sql/lorbefen.sql"
CONF=/etc/mysql/mariadb.conf.d/60-lorbefen.cnf
SOCK=/run/mysqld/mysqld.sock
ERRLOG=/var/log/mysql/lorbefen-ci.err
# The first user as seeded by sql/lorbefen.sql, and the password the log-in types.
FIRST_USER=admin
FIRST_PASS=BraleTra1
# Globals.LogItDo connects with this password.
LOG_PASS=YOUR_LOG_PASSWORD

SUDO=""
if [ "$(id -u)" -ne 0 ]; then SUDO=sudo; fi
fail() { echo "db.sh: $*" >&2; exit 1; }

# 1. MariaDB from Debian's packages (openssl derives the log-in password below).
if ! [ -x /usr/sbin/mariadbd ] || ! command -v mariadb >/dev/null 2>&1 || ! command -v openssl >/dev/null 2>&1; then
    echo "db.sh: installing mariadb-server, mariadb-client"
    $SUDO apt-get update
    $SUDO env DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server mariadb-client openssl
fi

# 2. Server settings: table names are written in mixed case (User, Template, ...), and all
#    quoting is \' with GROUP BY on non-aggregated columns.
$SUDO tee "$CONF" >/dev/null <<'EOF'
[mysqld]
lower_case_table_names = 1
sql_mode = STRICT_TRANS_TABLES,ERROR_FOR_DIVISION_BY_ZERO,NO_AUTO_CREATE_USER,NO_ENGINE_SUBSTITUTION
EOF

rootsql() { $SUDO mariadb --protocol=socket -S "$SOCK" -u root "$@"; }

if $SUDO mariadb-admin --protocol=socket -S "$SOCK" -u root ping >/dev/null 2>&1; then
    echo "db.sh: using the MariaDB server already running"
else
    # lower_case_table_names has to be in force when the datadir is created. The package's
    # own datadir was created before this file existed: set it aside and start a fresh one.
    DATADIR="$($SUDO my_print_defaults --mysqld | sed -n 's/^--datadir=//p' | tail -n1)"
    DATADIR="${DATADIR:-/var/lib/mysql}"
    MARK="$DATADIR/lorbefen-lctn1"
    if ! $SUDO test -f "$MARK"; then
        if $SUDO test -d "$DATADIR/mysql"; then
            OLD="$DATADIR.before-lorbefen.$(date +%Y%m%d%H%M%S)"
            echo "db.sh: moving $DATADIR (created without lower_case_table_names=1) to $OLD"
            $SUDO mv "$DATADIR" "$OLD"
        fi
        $SUDO install -d -o mysql -g mysql "$DATADIR"
        INITLOG="$(mktemp)"
        $SUDO mariadb-install-db --user=mysql --datadir="$DATADIR" --skip-test-db >"$INITLOG" 2>&1 \
            || { cat "$INITLOG" >&2; fail "mariadb-install-db failed"; }
        rm -f "$INITLOG"
        $SUDO touch "$MARK"
    fi
    $SUDO install -d -o mysql -g mysql /run/mysqld /var/log/mysql
    # No systemd here: mysqld_safe in the background, detached from this script's output.
    $SUDO setsid mysqld_safe --user=mysql --skip-syslog --log-error="$ERRLOG" </dev/null >/dev/null 2>&1 &
    for _ in $(seq 1 60); do
        if $SUDO mariadb-admin --protocol=socket -S "$SOCK" -u root ping >/dev/null 2>&1; then break; fi
        sleep 1
    done
    $SUDO mariadb-admin --protocol=socket -S "$SOCK" -u root ping >/dev/null 2>&1 \
        || { $SUDO tail -n 30 "$ERRLOG" >&2 || true; fail "MariaDB did not start"; }
fi

[ "$(rootsql -N -e 'SELECT @@lower_case_table_names')" = "1" ] || fail "lower_case_table_names is not 1"
MODE="$(rootsql -N -e 'SELECT @@sql_mode')"
case ",$MODE," in *,ONLY_FULL_GROUP_BY,*|*,NO_BACKSLASH_ESCAPES,*) fail "sql_mode holds $MODE" ;; esac
# Anonymous accounts would take 'localhost' log-ins away from the '%' accounts.
rootsql -N -e "SELECT CONCAT('''''@''', Host, '''') FROM mysql.user WHERE User=''" | while read -r ANON; do
    rootsql -e "DROP USER $ANON"
done

# 3. Load the schema.
rootsql -e "DROP DATABASE IF EXISTS lorbefen"
rootsql < "$SCHEMA" || fail "sql/lorbefen.sql did not load"
echo "db.sh: sql/lorbefen.sql loaded"

# 4. The first log-in: the MySQL password is TxtEC(password, user name) cut to 16 characters:
#    Triple-DES (CBC, zero IV, PKCS7) of the UTF-16LE password, keyed with the MD5 of the
#    UTF-16LE user name, in Base64.
KEY="$(printf '%s' "$FIRST_USER" | iconv -t UTF-16LE | openssl dgst -md5 -binary | od -An -tx1 | tr -d ' \n')"
DERIVED="$(printf '%s' "$FIRST_PASS" | iconv -t UTF-16LE | openssl enc -des-ede-cbc -K "$KEY" -iv 0000000000000000 | base64 -w0 | cut -c1-16)"
usersql() { mariadb -h 127.0.0.1 -u "$FIRST_USER" --password="$DERIVED" lorbefen -N "$@"; }

# The statements the log-in runs, in order (src/MainWindow.Login.vb, MainWindow.Utilities.vb).
ACCESS="$(usersql -e "SELECT * FROM user WHERE UserName='$FIRST_USER'" | cut -f8)" \
    || fail "$FIRST_USER cannot log in with the derived password"
[ "$ACCESS" = "444444414" ] || fail "user row of $FIRST_USER not found (Access '$ACCESS')"
usersql >/dev/null -e "
SELECT LID FROM customer WHERE CID=1;
SELECT Name FROM customer WHERE CID=1;
SELECT FLPath FROM files WHERE FLLastWrite>0 AND FLPath Like 'Z000000 Preview Templates%' AND (FLPath LIKE '%LorbeFen%');
SELECT Updated FROM system WHERE \`Type\`='TCCID' AND \`Value\` LIKE '1|%';
SELECT CID,Name FROM customer ORDER BY Name;
SELECT PID,Name,IPAddress,CID,MainControl FROM playlist ORDER BY Name;
SELECT PID FROM player;
SELECT UID,FullName,UserName FROM user LEFT JOIN customer ON user.CID = customer.CID WHERE UID > 1 ORDER BY FullName;
SELECT PID FROM playlist WHERE CID=1 AND MainControl<0;
Select EPOS FROM customer WHERE CID=1;" || fail "the log-in's statements fail for $FIRST_USER"
echo "db.sh: $FIRST_USER logs in with the derived password"

# 5. logIt writes the log, as Globals.LogItDo does.
mariadb -h 127.0.0.1 -u logIt --password="$LOG_PASS" lorbefen \
    -e "INSERT INTO log (Who,What) VALUES ('$FIRST_USER','Login by $FIRST_USER from BraleTra .ci/db.sh');" \
    || fail "logIt cannot insert into log"
[ "$(usersql -e "SELECT COUNT(*) FROM log WHERE \`What\` LIKE 'Login by $FIRST_USER%'")" -ge 1 ] || fail "log row missing"
echo "db.sh: logIt inserts into log"
