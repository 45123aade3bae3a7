# Stand-in for the domain's Kerberos: a local KDC (Debian's krb5-kdc) with a user and the SQL Server
# stand-in's service principal, so that SqlClient's integrated login under Mono gets its ticket.
# Sourced by start.sh: exports the settings, brings the KDC up once and kinits the user.
export KRB5_CONFIG=$(dirname "$(readlink -f "${BASH_SOURCE[0]}")")/krb5.conf
export KRB5_KDC_PROFILE=${KRB5_CONFIG%/*}/kdc.conf KRB5CCNAME=FILE:/tmp/uninstall-kdc/ccache
if [ ! -f /tmp/uninstall-kdc/principal ]; then
  mkdir -p /tmp/uninstall-kdc
  kdb5_util create -s -r UNINSTALL.TEST -P "$(head -c 18 /dev/urandom | base64)" > /dev/null
  for p in administrator MSSQLSvc/localhost; do kadmin.local -q "addprinc -randkey $p" > /dev/null 2>&1; done
  kadmin.local -q "ktadd -k /tmp/uninstall-kdc/user.keytab administrator" > /dev/null
fi
kill -0 "$(cat /tmp/uninstall-kdc/kdc.pid 2> /dev/null)" 2> /dev/null || krb5kdc -P /tmp/uninstall-kdc/kdc.pid
klist -s || kinit -k -t /tmp/uninstall-kdc/user.keytab administrator
