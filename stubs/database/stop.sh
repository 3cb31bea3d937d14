#!/bin/bash
# Stops the private PostgreSQL that start.sh started.
su postgres -c "/usr/lib/postgresql/15/bin/pg_ctl -D /tmp/welvora-pg -m fast -w stop" >/dev/null
