# Starts this machine's stand-ins; source it from the project folder (". stubs/start.sh") so that
# its settings stay in the shell. A Kerberos realm LOCALHOST whose KDC listens on localhost port
# 8888 (sign-in stand-in for SqlClient's integrated security), the SQL Server stand-in on
# localhost port 1433, the MSMQ stand-in's folder and Mono's registry, all under run/.
STUBS=$PWD/stubs RUN=$PWD/run
mkdir -p "$RUN/kdc" "$RUN/registry"
export KRB5_CONFIG=$STUBS/krb5.conf KRB5_KDC_PROFILE=$STUBS/kdc.conf KRB5CCNAME=FILE:$RUN/krb5cc
export MSMQ_FOLDER=$RUN/queues MONO_REGISTRY_PATH=$RUN/registry MONO_PATH=$STUBS/Messaging/bin/Debug/net48 MONO_IOMAP=all
if [ ! -f "$RUN/kdc/principal" ]; then
  (cd "$RUN/kdc" && kdb5_util create -s -P stand-in -r LOCALHOST >/dev/null &&
    kadmin.local -q "addprinc -pw stand-in $(id -un)" >/dev/null 2>&1 &&
    kadmin.local -q "addprinc -randkey MSSQLSvc/localhost" >/dev/null 2>&1)
fi
(cd "$RUN/kdc" && exec krb5kdc -n > ../kdc.log 2>&1) &
until echo stand-in | kinit "$(id -un)" >/dev/null 2>&1; do sleep 0.2; done
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$RUN/databases" > "$RUN/sqlserver.log" 2>&1 &
until grep -q listening "$RUN/sqlserver.log"; do sleep 0.2; done
