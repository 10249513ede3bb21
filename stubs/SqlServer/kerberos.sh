# Sign-in stand-in for the SQL Server stand-in: SqlClient's Trusted_Connection signs in through
# Kerberos (GSSAPI), so this sets up an MIT Kerberos realm (Debian's krb5-kdc, krb5-admin-server and krb5-user) in a
# folder of the run, starts its KDC on 127.0.0.1, signs the current user in, and registers the
# service principals the client asks for (MSSQLSvc/<host> and MSSQLSvc/<host>:<port>).
# Source it inside the run's network namespace:  . stubs/SqlServer/kerberos.sh <folder> [port]
krb_dir=$1; krb_port=${2:-1433}; krb_host=$(hostname); krb_pw=stand-in-only
export KRB5_CONFIG="$krb_dir/krb5.conf" KRB5_KDC_PROFILE="$krb_dir/kdc.conf" KRB5CCNAME="FILE:$krb_dir/ccache"
mkdir -p "$krb_dir"
cat > "$KRB5_CONFIG" <<CONF
[libdefaults]
  default_realm = EXAMPLE.TEST
  rdns = false
  dns_canonicalize_hostname = false
  dns_lookup_kdc = false
  dns_lookup_realm = false
[realms]
  EXAMPLE.TEST = {
    kdc = 127.0.0.1
  }
CONF
cat > "$KRB5_KDC_PROFILE" <<CONF
[realms]
  EXAMPLE.TEST = {
    database_name = $krb_dir/principal
    key_stash_file = $krb_dir/stash
    acl_file = $krb_dir/kadm5.acl
  }
[logging]
  kdc = FILE:$krb_dir/kdc.log
CONF
if [ ! -f "$krb_dir/principal" ]; then
  kdb5_util create -s -r EXAMPLE.TEST -P "$krb_pw" > /dev/null
  kadmin.local -q "addprinc -pw $krb_pw $(id -un)" > /dev/null
  kadmin.local -q "addprinc -randkey MSSQLSvc/$krb_host" > /dev/null
  kadmin.local -q "addprinc -randkey MSSQLSvc/$krb_host:$krb_port" > /dev/null
fi
krb5kdc -n & krb_kdc_pid=$!
for _ in $(seq 40); do echo "$krb_pw" | kinit "$(id -un)" > /dev/null 2>&1 && break; sleep 0.25; done
klist -s || echo "kerberos.sh: the user could not be signed in" >&2
