-- TxnFlow: MariaDB schema of the database `txn_progress`, the tables and columns that every SQL
-- statement in the VB sources needs. Load it into a freshly created database:
--   CREATE DATABASE txn_progress CHARACTER SET utf8mb4;
--   mariadb txn_progress < schema.sql
-- Foreign keys only where a delete of the parent alone must take its children (ON DELETE
-- CASCADE: a purged task's steps and progress, a deleted workflow's steps, runs, rows and logs);
-- no seed rows (the first run's SetupForm creates the super admin, the system organisation and
-- its function teams).
-- Flags are TINYINT(1) 0/1; ids are BIGINT; times are DATETIME in server local time.

SET NAMES utf8mb4;

-- ---------------------------------------------------------------- accounts

CREATE TABLE users (
    id                     BIGINT       NOT NULL AUTO_INCREMENT,
    username               VARCHAR(255) NOT NULL,
    email                  VARCHAR(255) NULL,
    display_name           VARCHAR(255) NOT NULL,
    password_hash          VARCHAR(255) NOT NULL,
    created_by             BIGINT       NULL,
    is_admin               TINYINT(1)   NOT NULL DEFAULT 0,
    is_super_admin         TINYINT(1)   NOT NULL DEFAULT 0,
    is_test_account        TINYINT(1)   NOT NULL DEFAULT 0,
    admin_expires_at       DATETIME     NULL,
    is_active              TINYINT(1)   NOT NULL DEFAULT 1,
    is_self_registered     TINYINT(1)   NOT NULL DEFAULT 0,
    is_team_only           TINYINT(1)   NOT NULL DEFAULT 0,
    is_org_managed         TINYINT(1)   NOT NULL DEFAULT 0,
    home_org_id            BIGINT       NULL,
    repeat_remind_minutes  INT          NOT NULL DEFAULT 10,
    snooze_minutes         INT          NOT NULL DEFAULT 10,
    check_interval_seconds INT          NOT NULL DEFAULT 30,
    org_create_quota       INT          NOT NULL DEFAULT 0,
    last_login_at          DATETIME     NULL,
    created_at             DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    UNIQUE KEY uq_users_username (username),
    UNIQUE KEY uq_users_email (email),
    KEY ix_users_created_by (created_by),
    KEY ix_users_home_org (home_org_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE auth_tokens (
    id           BIGINT   NOT NULL AUTO_INCREMENT,
    user_id      BIGINT   NOT NULL,
    token_hash   CHAR(64) NOT NULL,
    expires_at   DATETIME NULL,
    last_used_at DATETIME NULL,
    created_at   DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_auth_tokens_hash (token_hash),
    KEY ix_auth_tokens_user (user_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE admin_applications (
    id          BIGINT      NOT NULL AUTO_INCREMENT,
    user_id     BIGINT      NOT NULL,
    reason      TEXT        NULL,
    status      VARCHAR(20) NOT NULL DEFAULT 'pending',
    reviewed_by BIGINT      NULL,
    reviewed_at DATETIME    NULL,
    created_at  DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_admin_applications_user (user_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------- organisations and teams

CREATE TABLE organizations (
    id            BIGINT       NOT NULL AUTO_INCREMENT,
    name          VARCHAR(255) NOT NULL,
    admin_user_id BIGINT       NOT NULL,
    created_by    BIGINT       NOT NULL,
    max_teams     INT          NOT NULL DEFAULT 0,
    is_system     TINYINT(1)   NOT NULL DEFAULT 0,
    expires_at    DATETIME     NULL,
    deleted_at    DATETIME     NULL,
    created_at    DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    UNIQUE KEY uq_organizations_name (name),
    KEY ix_organizations_admin (admin_user_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE org_admins (
    org_id     BIGINT NOT NULL,
    user_id    BIGINT NOT NULL,
    granted_by BIGINT NOT NULL,
    PRIMARY KEY (org_id, user_id),
    KEY ix_org_admins_user (user_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE org_roles (
    id         BIGINT       NOT NULL AUTO_INCREMENT,
    org_id     BIGINT       NOT NULL,
    name       VARCHAR(255) NOT NULL,
    created_by BIGINT       NOT NULL,
    created_at DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    UNIQUE KEY uq_org_roles_org_name (org_id, name)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE org_role_members (
    role_id BIGINT NOT NULL,
    user_id BIGINT NOT NULL,
    PRIMARY KEY (role_id, user_id),
    KEY ix_org_role_members_user (user_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE org_events (
    id              BIGINT       NOT NULL AUTO_INCREMENT,
    org_id          BIGINT       NOT NULL,
    team_id         BIGINT       NULL,
    event_type      VARCHAR(50)  NOT NULL,
    ref_id          BIGINT       NOT NULL,
    title           VARCHAR(255) NOT NULL,
    content         TEXT         NULL,
    status          VARCHAR(20)  NOT NULL DEFAULT 'pending',
    created_by      BIGINT       NOT NULL,
    handler_user_id BIGINT       NULL,
    handler_role_id BIGINT       NULL,
    created_at      DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_org_events_org (org_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE org_team_logs (
    id         BIGINT      NOT NULL AUTO_INCREMENT,
    org_id     BIGINT      NULL,
    team_id    BIGINT      NULL,
    role_id    BIGINT      NULL,
    user_id    BIGINT      NOT NULL,
    action     VARCHAR(50) NOT NULL,
    note       TEXT        NULL,
    created_at DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_org_team_logs_created (created_at),
    KEY ix_org_team_logs_org (org_id),
    KEY ix_org_team_logs_team (team_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE org_join_requests (
    id          BIGINT      NOT NULL AUTO_INCREMENT,
    org_id      BIGINT      NOT NULL,
    user_id     BIGINT      NOT NULL,
    reason      TEXT        NULL,
    status      VARCHAR(20) NOT NULL DEFAULT 'pending',
    reviewed_by BIGINT      NULL,
    reviewed_at DATETIME    NULL,
    created_at  DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_org_join_requests_org (org_id),
    KEY ix_org_join_requests_user (user_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE org_extension_requests (
    id             BIGINT      NOT NULL AUTO_INCREMENT,
    org_id         BIGINT      NOT NULL,
    requested_by   BIGINT      NOT NULL,
    days           INT         NOT NULL,
    reason         TEXT        NULL,
    assign_role_id BIGINT      NULL,
    notify_user_id BIGINT      NULL,
    status         VARCHAR(20) NOT NULL DEFAULT 'pending',
    reviewed_by    BIGINT      NULL,
    reviewed_at    DATETIME    NULL,
    created_at     DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_org_extension_requests_org (org_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE org_team_limit_requests (
    id            BIGINT      NOT NULL AUTO_INCREMENT,
    org_id        BIGINT      NOT NULL,
    requested_by  BIGINT      NOT NULL,
    requested_max INT         NOT NULL,
    reason        TEXT        NULL,
    status        VARCHAR(20) NOT NULL DEFAULT 'pending',
    reviewed_by   BIGINT      NULL,
    reviewed_at   DATETIME    NULL,
    created_at    DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_org_team_limit_requests_org (org_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- A team's name is unique over all rows, soft-deleted ones included: a deleted team can be
-- restored, and invitations look a team up by its name.
CREATE TABLE teams (
    id            BIGINT       NOT NULL AUTO_INCREMENT,
    name          VARCHAR(255) NOT NULL,
    created_by    BIGINT       NOT NULL,
    org_id        BIGINT       NULL,
    function_type VARCHAR(50)  NULL,
    deleted_at    DATETIME     NULL,
    created_at    DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    UNIQUE KEY uq_teams_name (name),
    KEY ix_teams_org (org_id),
    KEY ix_teams_created_by (created_by)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE team_members (
    team_id BIGINT NOT NULL,
    user_id BIGINT NOT NULL,
    PRIMARY KEY (team_id, user_id),
    KEY ix_team_members_user (user_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE team_managers (
    team_id    BIGINT NOT NULL,
    user_id    BIGINT NOT NULL,
    granted_by BIGINT NOT NULL,
    PRIMARY KEY (team_id, user_id),
    KEY ix_team_managers_user (user_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- direction: 'user_request' (a user asks to join) or 'admin_invite'.
CREATE TABLE team_requests (
    id           BIGINT      NOT NULL AUTO_INCREMENT,
    team_id      BIGINT      NOT NULL,
    user_id      BIGINT      NOT NULL,
    direction    VARCHAR(20) NOT NULL,
    status       VARCHAR(20) NOT NULL DEFAULT 'pending',
    note         TEXT        NULL,
    created_by   BIGINT      NOT NULL,
    responded_by BIGINT      NULL,
    responded_at DATETIME    NULL,
    created_at   DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_team_requests_team (team_id),
    KEY ix_team_requests_user (user_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------- tasks

-- status: 'todo', 'doing', 'done'; scope: 'personal', 'team', 'organization' (role_id for role
-- tasks). updated_at keeps its value when an UPDATE writes `updated_at = updated_at`.
CREATE TABLE tasks (
    id                    BIGINT       NOT NULL AUTO_INCREMENT,
    title                 VARCHAR(255) NOT NULL,
    detail                MEDIUMTEXT   NULL,
    priority              INT          NOT NULL DEFAULT 0,
    status                VARCHAR(20)  NOT NULL DEFAULT 'todo',
    scope                 VARCHAR(20)  NOT NULL DEFAULT 'personal',
    owner_id              BIGINT       NOT NULL,
    team_id               BIGINT       NULL,
    org_id                BIGINT       NULL,
    role_id               BIGINT       NULL,
    handler_id            BIGINT       NULL,
    last_processed_at     DATETIME     NULL,
    due_at                DATETIME     NULL,
    remind_before_minutes INT          NOT NULL DEFAULT 0,
    repeat_remind_minutes INT          NULL,
    deferred_until        DATETIME     NULL,
    defer_reason          VARCHAR(500) NULL,
    deferred_at           DATETIME     NULL,
    defer_count           INT          NOT NULL DEFAULT 0,
    next_remind_at        DATETIME     NULL,
    last_remind_at        DATETIME     NULL,
    completed_at          DATETIME     NULL,
    created_at            DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    updated_at            DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP ON UPDATE CURRENT_TIMESTAMP,
    deleted_at            DATETIME     NULL,
    PRIMARY KEY (id),
    KEY ix_tasks_owner (owner_id),
    KEY ix_tasks_team (team_id),
    KEY ix_tasks_org (org_id),
    KEY ix_tasks_next_remind (next_remind_at)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE task_steps (
    id            BIGINT      NOT NULL AUTO_INCREMENT,
    task_id       BIGINT      NOT NULL,
    user_id       BIGINT      NOT NULL,
    content       TEXT        NOT NULL,
    status_before VARCHAR(20) NULL,
    status_after  VARCHAR(20) NULL,
    created_at    DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_task_steps_task (task_id),
    KEY ix_task_steps_user (user_id),
    FOREIGN KEY (task_id) REFERENCES tasks (id) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- user_id becomes NULL when the user is deleted.
CREATE TABLE task_progress (
    id          BIGINT      NOT NULL AUTO_INCREMENT,
    task_id     BIGINT      NOT NULL,
    user_id     BIGINT      NULL,
    action      VARCHAR(50) NOT NULL,
    from_status VARCHAR(20) NULL,
    to_status   VARCHAR(20) NULL,
    note        TEXT        NULL,
    created_at  DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_task_progress_task (task_id),
    KEY ix_task_progress_user (user_id),
    KEY ix_task_progress_created (created_at),
    FOREIGN KEY (task_id) REFERENCES tasks (id) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- frequency: 'daily', 'weekly', 'monthly', 'yearly', ...; time_of_day is read back with
-- TimeSpan.Parse ("09:00:00").
CREATE TABLE recurring_events (
    id               BIGINT       NOT NULL AUTO_INCREMENT,
    user_id          BIGINT       NOT NULL,
    title            VARCHAR(255) NOT NULL,
    content          TEXT         NULL,
    frequency        VARCHAR(20)  NOT NULL,
    time_of_day      TIME         NULL,
    weekday          INT          NULL,
    day_of_month     INT          NULL,
    month_of_year    INT          NULL,
    next_at          DATETIME     NULL,
    last_notified_at DATETIME     NULL,
    is_active        TINYINT(1)   NOT NULL DEFAULT 1,
    created_at       DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_recurring_events_user (user_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------- workflows

CREATE TABLE workflows (
    id            BIGINT       NOT NULL AUTO_INCREMENT,
    org_id        BIGINT       NOT NULL,
    team_id       BIGINT       NULL,
    name          VARCHAR(255) NOT NULL,
    table_columns TEXT         NULL,
    is_active     TINYINT(1)   NOT NULL DEFAULT 1,
    created_by    BIGINT       NOT NULL,
    created_at    DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_workflows_org (org_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- affected_variables: one variable name a line.
CREATE TABLE workflow_steps (
    id                 BIGINT       NOT NULL AUTO_INCREMENT,
    workflow_id        BIGINT       NOT NULL,
    step_order         INT          NOT NULL,
    name               VARCHAR(255) NOT NULL,
    can_create_table   TINYINT(1)   NOT NULL DEFAULT 0,
    can_review_table   TINYINT(1)   NOT NULL DEFAULT 0,
    can_print          TINYINT(1)   NOT NULL DEFAULT 0,
    affected_data      VARCHAR(200) NULL,
    affected_variables TEXT         NULL,
    PRIMARY KEY (id),
    KEY ix_workflow_steps_workflow (workflow_id, step_order),
    FOREIGN KEY (workflow_id) REFERENCES workflows (id) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE workflow_step_users (
    step_id BIGINT NOT NULL,
    user_id BIGINT NOT NULL,
    PRIMARY KEY (step_id, user_id),
    FOREIGN KEY (step_id) REFERENCES workflow_steps (id) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE workflow_step_teams (
    step_id BIGINT NOT NULL,
    team_id BIGINT NOT NULL,
    PRIMARY KEY (step_id, team_id),
    FOREIGN KEY (step_id) REFERENCES workflow_steps (id) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- status: 'running' or 'completed'.
CREATE TABLE workflow_instances (
    id                 BIGINT       NOT NULL AUTO_INCREMENT,
    workflow_id        BIGINT       NOT NULL,
    task_id            BIGINT       NULL,
    team_id            BIGINT       NULL,
    org_id             BIGINT       NULL,
    title              VARCHAR(255) NOT NULL,
    status             VARCHAR(20)  NOT NULL DEFAULT 'running',
    current_step_order INT          NOT NULL DEFAULT 1,
    created_by         BIGINT       NOT NULL,
    created_at         DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    completed_at       DATETIME     NULL,
    PRIMARY KEY (id),
    KEY ix_workflow_instances_org (org_id),
    KEY ix_workflow_instances_workflow (workflow_id),
    FOREIGN KEY (workflow_id) REFERENCES workflows (id) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

CREATE TABLE workflow_logs (
    id          BIGINT      NOT NULL AUTO_INCREMENT,
    instance_id BIGINT      NOT NULL,
    step_id     BIGINT      NOT NULL,
    user_id     BIGINT      NOT NULL,
    action      VARCHAR(50) NOT NULL,
    note        TEXT        NULL,
    created_at  DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_workflow_logs_instance (instance_id),
    FOREIGN KEY (instance_id) REFERENCES workflow_instances (id) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- data_json: a JSON object of column name -> text; status: 'pending', 'approved', 'rejected'.
CREATE TABLE workflow_table_rows (
    id          BIGINT      NOT NULL AUTO_INCREMENT,
    instance_id BIGINT      NOT NULL,
    step_id     BIGINT      NOT NULL,
    data_json   MEDIUMTEXT  NOT NULL,
    status      VARCHAR(20) NOT NULL DEFAULT 'pending',
    created_by  BIGINT      NOT NULL,
    created_at  DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    reviewed_by BIGINT      NULL,
    reviewed_at DATETIME    NULL,
    PRIMARY KEY (id),
    KEY ix_workflow_table_rows_instance (instance_id),
    FOREIGN KEY (instance_id) REFERENCES workflow_instances (id) ON DELETE CASCADE
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- definition: the table template as JSON.
CREATE TABLE table_templates (
    id         BIGINT       NOT NULL AUTO_INCREMENT,
    org_id     BIGINT       NOT NULL,
    name       VARCHAR(255) NOT NULL,
    definition MEDIUMTEXT   NOT NULL,
    created_by BIGINT       NOT NULL,
    created_at DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_table_templates_org (org_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- ---------------------------------------------------------------- wallpapers

CREATE TABLE user_wallpapers (
    id         BIGINT       NOT NULL AUTO_INCREMENT,
    user_id    BIGINT       NOT NULL,
    name       VARCHAR(255) NOT NULL,
    mime       VARCHAR(100) NOT NULL,
    data       LONGBLOB     NOT NULL,
    size_bytes INT          NOT NULL,
    created_at DATETIME     NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_user_wallpapers_user (user_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;

-- status: 'active' or 'expired'.
CREATE TABLE wallpaper_tasks (
    id             BIGINT      NOT NULL AUTO_INCREMENT,
    org_id         BIGINT      NULL,
    team_id        BIGINT      NULL,
    creator_id     BIGINT      NOT NULL,
    target_user_id BIGINT      NOT NULL,
    wallpaper_id   BIGINT      NOT NULL,
    due_at         DATETIME    NOT NULL,
    end_at         DATETIME    NULL,
    status         VARCHAR(20) NOT NULL DEFAULT 'active',
    created_at     DATETIME    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    PRIMARY KEY (id),
    KEY ix_wallpaper_tasks_target (target_user_id),
    KEY ix_wallpaper_tasks_creator (creator_id)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;
