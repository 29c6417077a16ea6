// Stands in for the admin files of the calling site creator program.
