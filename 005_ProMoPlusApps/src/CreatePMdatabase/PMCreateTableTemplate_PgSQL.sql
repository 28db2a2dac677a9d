SELECT pm_create_table('{0}', $pmcols${1}$pmcols$, $pmidx${2}$pmidx$);
